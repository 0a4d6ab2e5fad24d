/*
 * Hands out log4net loggers whose global context is stamped with the current AutoAufgabeId and
 * process id on each access, plus one lazily built Logging object for this task kind.
 * AutoAufgabeId must be set before Logging is first read.
 */
using System.Reflection;
using Akte.ServerProcesses.Separate.Helper;
using Akte.ServerProcesses.Separate.Helper.Enums;
using log4net;
using log4net.Util;

namespace Akte.ServerProcesses.Separate.DeletePortalMsg
{
  internal class Static
  {
    private static Logging _logging;

    private static int _pId;

    internal static int AutoAufgabeId { get; set; }

    private static int ProcessId
    {
      get
      {
        // Zero marks "not yet read", so the process lookup runs once.
        if (_pId == 0) _pId =
          System.Diagnostics.Process.GetCurrentProcess().Id;
        return _pId;
      }
    }

    internal static ILog Log
    {
      get
      {
        log4net.GlobalContext.Properties["AutoAufgabeId"] = AutoAufgabeId;
        log4net.GlobalContext.Properties["ProcessId"] = ProcessId;
        return log4net.LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
      }
    }

    /// <summary>
    /// Created on first access and captures AutoAufgabeId then; later changes don't reach it.
    /// </summary>
    internal static Logging Logging => _logging ?? (_logging = new Logging(AufgabenArt.DeleteNachrichtVonPortal, AutoAufgabeId));
  }
}
