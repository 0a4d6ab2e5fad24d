using System;
using System.Windows.Forms;


namespace TelroVo.Toolbox.Saldenabgleich
{
    static class Program
    {
        /// <summary>
        /// Der Haupteinstiegspunkt für die Anwendung.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            /*Run the process*/
            bool runOK = false;
            string tmpArg;
            string runEnv = "addison";
            string runConn = "";

            for (int i = 0; i < args.Length; i++)
            {
                tmpArg = args[i];
                if (tmpArg.StartsWith("-Key:")) // prüfen, ob aufzurufendes Programm freigegeben ist
                {
                                        tmpArg = tmpArg.Substring("-Key:".Length);
                    DateTime tmpDate = DateTime.Now.Date;

                    String tmpStr = String.Empty;
                    tmpStr = tmpDate.ToString("d", System.Globalization.CultureInfo.CreateSpecificCulture("de-DE"));; // Datum im DE Format
                    tmpStr = Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(tmpStr));// convert auf verdecktes Format (Base64)
                    tmpStr = tmpStr.TrimEnd('='); // Füllzeichen des Base64-Formats sind beim Aufruf optional
                    if (tmpStr.Length < tmpArg.Length)
                    {
                        tmpArg = tmpArg.Substring(0, tmpStr.Length); // für einen korrekten Stringvergleich
                    }

                    if (tmpStr.Length > 0 && String.CompareOrdinal(tmpArg, tmpStr) == 0) // nur ein vollständiger Datumsstring gleicher Länge wird akzeptiert
                    {
                        runOK = true;
                    }
                }
                else if (tmpArg.StartsWith("-Env:"))// Prüfung auf Übergabewert der Environment der Hauptanwendung (Livesystem, Testsystem)
                {
                    runEnv = tmpArg.Substring("-Env:".Length).ToLower();
                }
                else if (tmpArg.StartsWith("-Conn:"))// Prüfung auf Übergabewert connection string zur Hauptanwendung
                {
                    runConn = tmpArg.Substring("-Conn:".Length);
                }
            }
            if (!runOK)
            {
                MessageBox.Show("Ein direkter Aufruf ist nicht möglich." + Environment.NewLine +
                            "Starten Sie den Saldenabgleich über den Menüpunkt in der Hauptanwendung.", "Saldenabgleich",
                            MessageBoxButtons.OK, MessageBoxIcon.Hand);
                return;
            }




            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            FormMain hauptFenster = new FormMain(runEnv, runConn); //definieren der hauptfenster form


            Application.Run(hauptFenster);

}
}
}
