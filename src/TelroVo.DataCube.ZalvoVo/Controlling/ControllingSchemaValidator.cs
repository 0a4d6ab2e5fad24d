/*
 * Runs a preflight check of the controlling tables before export. It opens a SQL connection with
 * Base64-decoded server, database and login values from faktoren and asks
 * ControllingSchemaDefinition.SchemaIstAktuell whether the schema matches. The method returns
 * true, together with a user-facing message, only when the connection succeeds and the schema is
 * not current. A failed connection or any exception returns false with a null message, so a check
 * that cannot run is not reported as a schema problem. The using block disposes the connection on
 * every path.
 */
namespace TelroVo.DataCube.ZalvoVo.Controlling {
    public static class ControllingSchemaValidator {
        public static bool TryFindeSchemaProblem(TelroVo.DataCube.Parameter.Faktoren faktoren, out string anwenderMeldung) {
            anwenderMeldung = null;
            try {
                string server = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlServer);
                string datenbank = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlDbo);
                string sqlUser = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlUser);
                string sqlPassword = TelroVo.DataCube.Parameter.Profile.Base64Decode(faktoren.SqlPassword);
                bool verbunden;
                using (System.Data.SqlClient.SqlConnection connection = TelroVo.DataCube.Parameter.Sql_Helper.ErstelleVerbindung_Datenbank(server, datenbank, sqlUser, sqlPassword, out verbunden)) {
                    // A missing or unopened connection returns false without logging and is
                    // treated the same as "no problem found".
                    if (connection == null || !verbunden) {
                        return false;
                    }
                    // When the schema is current, the method returns false and anwenderMeldung
                    // stays null.
                    if (TelroVo.DataCube.Parameter.ControllingSchemaDefinition.SchemaIstAktuell(connection)) return false;
                    anwenderMeldung = BaueAnwenderMeldung();
                    return true;
                }
            } catch (System.Exception ex) {
                // This catch also covers exceptions from decoding the settings. It logs them and,
                // like the other failure paths, reports no problem.
                TelroVo.DataCube.Parameter.ErrorLogger.Log("Preflight-Schemaprüfung Controlling konnte nicht durchgeführt werden (Export läuft regulär weiter)", ex, "TryFindeSchemaProblem", "d:\\c\\net\\app\\rewe\\toolbox\\datacube\\zalvovo\\Controlling\\ControllingSchemaValidator.cs", 79);
                anwenderMeldung = null;
                return false;
            }
        }
        /// <summary>
        /// Builds four paragraphs separated by blank lines using AppendLine, which uses
        /// Environment.NewLine, so the returned text ends with a line break.
        /// </summary>
        private static string BaueAnwenderMeldung() {
            System.Text.StringBuilder text = new System.Text.StringBuilder();
            text.AppendLine("Die SQL-Datenbank von DORRINEX DataCube ist noch nicht auf dem aktuellsten Stand und kann für den Controlling-Export noch nicht verwendet werden.");
            text.AppendLine();
            text.AppendLine("Das Schema der Controlling-Tabellen weicht vom erwarteten Aufbau ab.");
            text.AppendLine();
            text.AppendLine("Bitte aktualisieren Sie die DataCube-Datenbank (Schaltfläche \"Aktualisieren\") und starten Sie den Export anschließend erneut.");
            text.AppendLine();
            text.AppendLine("Hinweis: Beim Aktualisieren werden die Controlling-Tabellen neu aufgebaut. Die darin enthaltenen Daten gehen dabei verloren und werden durch den nächsten Export wieder bereitgestellt.");
            return text.ToString();
        }
    }
}
