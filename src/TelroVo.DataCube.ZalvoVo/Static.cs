/*
 * Provides one shared TraceSource named after the executing assembly, created once when the class
 * is first used.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace TelroVo.DataCube.ZalvoVo
{
    internal static class Static
	{
		private const string AddisonTraceSourceTyp = "Addison.Diagnostics.TraceSource, Addison.Diagnostics";
		private static TraceSource ErzeugeTraceSource()
		{
			string sName = Assembly.GetExecutingAssembly().GetName().Name;
			try
			{
				// The type is used only if it loads and derives from TraceSource. Otherwise, or on
				// any exception, a plain TraceSource is created.
				Type wtyp = Type.GetType(AddisonTraceSourceTyp, false);
				if (wtyp != null && typeof(TraceSource).IsAssignableFrom(wtyp))
					return (TraceSource)Activator.CreateInstance(wtyp, new object[] { sName });
			}
			catch { }
			return new TraceSource(sName);
		}
		internal static readonly TraceSource Trace = ErzeugeTraceSource();
	}
}
