/*
 * Public contract for exportable items: a name plus two Faktoren-based strings.
 */
namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    public interface IDataItem
    {
        string ExportName();

        string AusgabeHeader(Faktoren faktoren);

        string AusgabeAddison(Faktoren faktoren);
    }
}
