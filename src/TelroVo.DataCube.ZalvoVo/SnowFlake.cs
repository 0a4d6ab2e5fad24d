using System;
using TelroVo.DataCube.Parameter;

namespace TelroVo.DataCube.ZalvoVo
{
    /// <summary>
    /// Writes an exception to the DataCube log file.
    /// </summary>
    internal static class SnowFlake
    {
        internal static void LogToFile(Exception ex)
        {
            ErrorLogger.Log("Fehler: ", ex);
        }
    }
}
