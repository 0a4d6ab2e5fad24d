namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// One row of a loader's list; BulkInsert2 writes lists of these.
    /// </summary>
    public interface IDataItem
    {
    }
}
