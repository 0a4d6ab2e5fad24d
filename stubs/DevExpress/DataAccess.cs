// Stand-in for the namespace DevExpress.Data.Access (DevExpress data layer, not served by NuGet),
// which Saldenabgleich's FormMandantSearch imports: here it holds only how the grid reads a field
// of a row.
using System.ComponentModel;

namespace DevExpress.Data.Access
{
    public static class RowFieldReader
    {
        public static object GetValue(object row, string fieldName)
        {
            return row == null ? null : TypeDescriptor.GetProperties(row)[fieldName]?.GetValue(row);
        }
    }
}
