/*
 * Declares DataCubeEnvironment, a plain enum whose first member None has the underlying value 0,
 * so it is what an unset or default DataCubeEnvironment holds; the other members follow as 1 to 4
 * in declared order.
 */
using System.Data.SqlClient;
using System.Diagnostics.Eventing.Reader;
using System.Drawing.Drawing2D;
using System.Resources;
using System.Text.Json;
using System.Windows.Forms;
using TelroVo.DataCube.Parameter.Properties;
using System.Security.Cryptography;
using static System.Net.Mime.MediaTypeNames;
using static System.Collections.Specialized.BitVector32;
using static System.Windows.Forms.DataFormats;
using static System.Windows.Forms.VisualStyles.VisualStyleElement;
using System.Security.Policy;
using System.Reflection.Emit;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.Parameter
{
    public enum DataCubeEnvironment
    {
        None,
        Addison,
        AKTE,
        Addison_Controlling,
        Addison_lohn
    }
}
