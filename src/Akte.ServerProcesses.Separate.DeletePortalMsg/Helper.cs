// The server processes' helper library (Akte.ServerProcesses.Separate.Helper) is not part of
// this repository; these are the two types Static.cs uses, in their plainest form.
namespace Akte.ServerProcesses.Separate.Helper.Enums
{
  /// <summary>
  /// Kind of the automatic task a server process runs.
  /// </summary>
  public enum AufgabenArt
  {
    DeleteNachrichtVonPortal
  }
}

namespace Akte.ServerProcesses.Separate.Helper
{
  using Akte.ServerProcesses.Separate.Helper.Enums;

  /// <summary>
  /// Logging context of one run: the task kind and the run number (AutoAufgabeId).
  /// </summary>
  public class Logging
  {
    public Logging(AufgabenArt aufgabenArt, int autoAufgabeId)
    {
      AufgabenArt = aufgabenArt;
      AutoAufgabeId = autoAufgabeId;
    }

    public AufgabenArt AufgabenArt { get; }

    public int AutoAufgabeId { get; }
  }
}
