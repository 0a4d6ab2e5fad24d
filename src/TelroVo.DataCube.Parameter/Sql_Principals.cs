/*
 * Plain data holder for one principal record: name, numeric id, type, default schema, fixed-role
 * flag and authentication type.
 */
namespace TelroVo.DataCube.Parameter
{
    public class Sql_Principals
    {
        public string name { get; set; }

        public int principal_id { get; set; }

        public string type_desc { get; set; }

        public string default_schema_name { get; set; }

        public bool is_fixed_role { get; set; }
        public string authentication_type_desc { get; set; }
    }
}
