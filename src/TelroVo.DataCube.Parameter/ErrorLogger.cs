/*
 * Writes timestamped error entries with caller name, file and line into a monthly text file under
 * Statics.Path_Logfile, putting each new entry at the top of the file.
 */
namespace TelroVo.DataCube.Parameter
{
    using System;
    using System.IO;
    using System.Runtime.CompilerServices;

    public static class ErrorLogger
    {
        /// <summary>
        /// LogDirectory is read once when the class is first used, so Statics.Path_Logfile must be
        /// set before the first Log call; later changes are not seen.
        /// </summary>
        private static readonly string LogDirectory = Statics.Path_Logfile;
        private static string LogFilePath => Path.Combine(LogDirectory, $"logfileDataCube_{DateTime.Now:yyyyMM}.txt");

        public static void Log(string message, Exception ex = null, [CallerMemberName] string memberName = "", [CallerFilePath] string filePath = "", [CallerLineNumber] int lineNumber = 0)
        {
            string fileName = Path.GetFileName(filePath);
            string caller = $"{fileName}.{memberName} (Zeile {lineNumber})";
            string entry = ex == null
                ? $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}: [{caller}] {message}{Environment.NewLine}"
                : $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}: [{caller}] {message} - {ex.Message}{Environment.NewLine}";

            try
            {
                // If the folder is missing the entry is dropped, and any I/O error inside is
                // swallowed, so a failed write does not reach the caller.
                if (Directory.Exists(LogDirectory))
                {
                    string logFilePath = LogFilePath;
                    string existingContent = File.Exists(logFilePath) ? File.ReadAllText(logFilePath) : string.Empty;
                    // Prepending means reading and rewriting the whole file on every call.
                    string newContent = entry + existingContent;
                    File.WriteAllText(logFilePath, newContent);
                }
            }
            catch (Exception)
            {
            }
        }
    }
}
