namespace TelroVo.DataCube.DALTETEC
{
    /// <summary>
    /// One row of a DALTETEC payroll loader's list; BulkinsertDALTETEC writes lists of these.
    /// </summary>
    public interface IDataDALTETEC
    {
    }
}
