/*
 * Reads the zmisdata, serverpath, accesspath and datapath entries from AddDestinationManager,
 * trims them and publishes them through Statics fields, where other code picks them up.
 */
namespace TelroVo.DataCube.Parameter
{
    using Addison.Connect.ATools;

    public class Addison_Values
    {
        public string DataPath
        {
            get;
            set;
        } = string.Empty;

        public string Server
        {
            get;
            set;
        } = string.Empty;

        public string ServerPath
        {
            get;
            set;
        } = string.Empty;

        public string AccessPath
        {
            get;
            set;
        } = string.Empty;

        public void Get_Addison_Values()
        {
            AddDestinationManager adm = new AddDestinationManager();
            var _zmisdata = adm["zmisdata"].Trim();
            var _serverpath = adm["serverpath"].Trim();
            var _accesspath = adm["accesspath"].Trim();
            var _datapath = adm["datapath"].Trim();

            Statics._Addison_accesspath = _accesspath;
            Statics._Addison_datapath = _datapath;
            Statics._Addison_serverpath = _serverpath;
            Statics._Addison_zmisdata = _zmisdata;

            // datapath is stored twice, in Statics._Addison_datapath and in
            // Statics.Path_Addison_Data, so readers of either field see the same trimmed value
            // after this call.
            Statics.Path_Addison_Data = _datapath;
        }
    }
}
