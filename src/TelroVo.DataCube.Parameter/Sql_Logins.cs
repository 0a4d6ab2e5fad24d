/*
 * Plain data holder for one login record: name, numeric principal id, type description, default
 * database and a disabled flag.
 */
using System.Data.SqlClient;
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter
{
    public class Sql_Logins
    {
        public string name { get; set; }

        public int principal_id { get; set; }

        public string type_desc { get; set; }

        public string default_database_name { get; set; }
        public bool is_disabled { get; set; }
    }
}
