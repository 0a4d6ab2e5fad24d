// Stand-in for the worker result protocol of the ADDISON host's controlling export assembly
// (Common.Business.Controlling.Export.IO.WorkerResultProtocol): reads the summary line a
// controlling export worker writes to its standard output.
using System;
using System.Globalization;
using System.IO;

namespace Common.Business.Controlling.Export.IO
{
    public static class WorkerResultProtocol
    {
        /// <summary>The summary line: SUMMARY;rows;combinations;emptyCombinations;checksum.</summary>
        public const string Kennung = "SUMMARY";

        /// <summary>Finds the last summary line in the output; false when there is none.</summary>
        public static bool TryParseSummary(string output, out long rows, out long combinations, out long emptyCombinations, out double checksum)
        {
            rows = combinations = emptyCombinations = 0;
            checksum = 0;
            if (string.IsNullOrEmpty(output)) return false;
            bool gefunden = false;
            using (StringReader reader = new StringReader(output))
            {
                string zeile;
                while ((zeile = reader.ReadLine()) != null)
                {
                    string[] teile = zeile.Trim().Split(';');
                    if (teile.Length != 5 || teile[0] != Kennung) continue;
                    if (long.TryParse(teile[1], NumberStyles.Integer, CultureInfo.InvariantCulture, out long r)
                        && long.TryParse(teile[2], NumberStyles.Integer, CultureInfo.InvariantCulture, out long k)
                        && long.TryParse(teile[3], NumberStyles.Integer, CultureInfo.InvariantCulture, out long l)
                        && double.TryParse(teile[4], NumberStyles.Float, CultureInfo.InvariantCulture, out double p))
                    {
                        rows = r; combinations = k; emptyCombinations = l; checksum = p;
                        gefunden = true;
                    }
                }
            }
            return gefunden;
        }
    }
}
