/*
 * Declares a public class that has no fields, methods or behaviour.
 */
using System.Windows.Forms;

namespace TelroVo.DataCube.Ausgabe
{
	public class AsciiCsv
	{
	}
}
