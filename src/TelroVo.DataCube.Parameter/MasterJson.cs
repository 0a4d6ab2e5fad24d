namespace TelroVo.DataCube.Parameter
{
    /// <summary>
    /// Content of DorrinexDataCube.json, which names the profile file that Profil_Load opens.
    /// </summary>
    public class MasterJson
    {
        public string Master { get; set; }
    }
}
