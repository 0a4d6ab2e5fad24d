/*
 * Carries one database user's name and integer flag columns as settable properties, with no logic
 * or validation.
 */
namespace TelroVo.DataCube.Parameter
{
    public class Sql_Database_Users
    {
        public string name { get; set; }
        public int hasdbaccess { get; set; }
        public int islogin { get; set; }
        public int isntname { get; set; }
        public int isntgroup { get; set; }
        public int isntuser { get; set; }
        public int issqluser { get; set; }
    }
}
