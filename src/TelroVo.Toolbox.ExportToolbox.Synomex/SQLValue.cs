/*
 * A settable record holding a name, a value and a check text.
 */
namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    public class SQLValue
    {
        public string Name { get; set; }
        public string Value { get; set; }
        public string pruefung { get; set; }
    }
}
