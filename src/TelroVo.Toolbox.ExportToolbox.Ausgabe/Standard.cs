/*
 * Writes a list of export items as one text file: the encoding and extension come from the
 * Faktoren settings, the folder is built per client and year range, any file of the same name is
 * deleted first, then a header line from the first item is followed by one line per item. Errors
 * are shown in message boxes and not rethrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using TelroVo.Toolbox.ExportToolbox.Synomex;

namespace TelroVo.Toolbox.ExportToolbox.Ausgabe
{
    public class Standard
    {
        public void DoExport(Faktoren faktoren, List<IDataItem> list)
        {
            System.Text.Encoding encoding = Encoding.Default;
            // Codes "0" to "7" each select an encoding; any other value, including null, keeps
            // Encoding.Default.
            if (faktoren.ZeichenSatz == "0")
                encoding = System.Text.Encoding.GetEncoding(1252);
            else if (faktoren.ZeichenSatz == "1")
                encoding = System.Text.Encoding.ASCII;
            else if (faktoren.ZeichenSatz == "2")
                encoding = System.Text.Encoding.Default;
            else if (faktoren.ZeichenSatz == "3")
                encoding = System.Text.Encoding.GetEncoding(10000);
            else if (faktoren.ZeichenSatz == "4")
                encoding = System.Text.Encoding.Unicode;
            else if (faktoren.ZeichenSatz == "5")
                encoding = System.Text.Encoding.UTF7;
            else if (faktoren.ZeichenSatz == "6")
                encoding = System.Text.Encoding.UTF8;
            else if (faktoren.ZeichenSatz == "7")
                encoding = System.Text.Encoding.UTF32;

            string txtDat = ".csv";
            if (faktoren.OptExportTxt == true)
                txtDat = ".txt";

            // An empty list ends here before any folder or file is made; the first item also
            // supplies the file name and the header.
            IDataItem idataitem = list.FirstOrDefault();

            if (idataitem == null)
                return;

            string sTime = Faktoren.Zeitstempel;
            string dataFileName = String.Empty;

            // Example: client 1001, ExportName "Sachkonten", timestamp option on with stamp S
            // gives "1001Sachkonten_S.csv"; client number and name are joined with no separator.
            if (faktoren.OptTimestampYes)
                dataFileName = faktoren.MandantNummer + idataitem.ExportName() + "_" + sTime + txtDat;
            else
                dataFileName = faktoren.MandantNummer + idataitem.ExportName() + txtDat;

            // The folder is PathExport, then the client number, then JahrVon-JahrBis with both
            // dates in the current culture's short date format.
            string dataFolder = System.IO.Path.Combine(faktoren.PathExport, faktoren.MandantNummer.ToString(), faktoren.JahrVon.ToShortDateString() + "-" + faktoren.JahrBis.ToShortDateString());

            if (!System.IO.Directory.Exists(dataFolder))
            {
                System.IO.Directory.CreateDirectory(dataFolder);
            }
            if (System.IO.File.Exists(System.IO.Path.Combine(dataFolder, dataFileName)))
            {
                try
                {
                    System.IO.File.Delete(System.IO.Path.Combine(dataFolder, dataFileName));
                    Application.DoEvents();
                }
                catch (Exception ex)
                {
                    // A failed delete is only reported; the CreateNew below then throws because
                    // the file still exists, and that error is reported as well.
                    MessageBox.Show(ex.Message, @"Fehler bei Datei-Löschung:", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            try
            {
                //schreiben
                using (System.IO.FileStream fileStream = new System.IO.FileStream(System.IO.Path.Combine(dataFolder, dataFileName), System.IO.FileMode.CreateNew))
                {
                    using (System.IO.StreamWriter textWriter = new System.IO.StreamWriter(fileStream, encoding))
                    {
                        // The header comes from the first item only, and the loop writes that same
                        // item again as the first data line.
                        textWriter.WriteLine(idataitem.AusgabeHeader(faktoren).ToString());

                        foreach (IDataItem ds in list)
                        {
                            textWriter.WriteLine(ds.AusgabeAddison(faktoren).ToString());
                        }
                        textWriter.Close();
                    }
                    fileStream.Close();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, @"Fehler bei Datei-Erstellung:", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

    }
}
