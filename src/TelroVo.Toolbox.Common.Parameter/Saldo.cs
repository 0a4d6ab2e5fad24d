/*
 * Holds one account row of a balance list: opening debit and credit values and fifteen
 * debit/credit period pairs. It can rewrite its account number by multiplying it with factors read
 * from a Faktoren object, and it can render semicolon-separated header and data lines whose column
 * orders match. SaveJson writes the settings of two converters into one shared konverter.json
 * file, carrying over the values of the converter that is not being saved so that neither
 * overwrites the other. A static flag and a small wrapper that pushes progress and text updates
 * into status-bar controls complete the file.
 */
using System;
using System.Text;
using System.Windows.Forms;


namespace TelroVo.Toolbox.Common.Parameter
{
    /// <summary>
    /// Each instance is one account line; the numbered Soll/Haben properties form fifteen period
    /// pairs, and SATZART starts as "B" unless a caller sets it.
    /// </summary>
    public class Saldo
    {
        /// <summary>
        /// Company code of the row; the shown methods never read it.
        /// </summary>
        public int BuKr { get; set; }
        public string AltKonto { get; set; }
        /// <summary>
        /// Account number kept as text; the widening methods parse it as a number and write the
        /// product back as text, so it must hold digits only when those methods run.
        /// </summary>
        public string KONTO { get; set; }
        public string BEZEICHNUNG { get; set; }
        /// <summary>
        /// Opening debit and credit; TxtSaldenliste writes them right after the account number,
        /// rounded to two places.
        /// </summary>
        public double EbSoll { get; set; }
        public double EbHaben { get; set; }
        public double EbSaldo { get; set; }
        public double JvkzSoll { get; set; }
        public double JvkZHaben { get; set; }
        public double JahrBewegung { get; set; }
        public double EndSaldo { get; set; }
        /// <summary>
        /// Pairs 01 to 15 appear in TxtSaldenliste in the order Soll01, Haben01, Soll02, and so on;
        /// SaldoLetzterMonat only ever fills pairs 01 to 12.
        /// </summary>
        public double Soll01 { get; set; }
        public double Haben01 { get; set; }
        public double Soll02 { get; set; }
        public double Haben02 { get; set; }
        public double Soll03 { get; set; }
        public double Haben03 { get; set; }
        public double Soll04 { get; set; }
        public double Haben04 { get; set; }
        public double Soll05 { get; set; }
        public double Haben05 { get; set; }
        public double Soll06 { get; set; }
        public double Haben06 { get; set; }
        public double Soll07 { get; set; }
        public double Haben07 { get; set; }
        public double Soll08 { get; set; }
        public double Haben08 { get; set; }
        public double Soll09 { get; set; }
        public double Haben09 { get; set; }
        public double Soll10 { get; set; }
        public double Haben10 { get; set; }
        public double Soll11 { get; set; }
        public double Haben11 { get; set; }
        public double Soll12 { get; set; }
        public double Haben12 { get; set; }
        public double Soll13 { get; set; }
        public double Haben13 { get; set; }
        public double Soll14 { get; set; }
        public double Haben14 { get; set; }
        public double Soll15 { get; set; }
        public double Haben15 { get; set; }
        public double SaldoJahrSoll { get; set; }
        public double SaldoJahrHaben { get; set; }
        public long MANDANT { get; set; }
        /// <summary>
        /// Defaults to "B" for every new instance.
        /// </summary>
        public string SATZART { get; set; } = "B";
        public string BUCHUNGSDATUMTAG { get; set; }
        public string VorzeichenEB { get; set; }
        public string ID { get; set; }
        public string DatumGebuchtHoechst { get; set; }
        public long Gegenkonto { get; set; }
        public string TypKonto { get; set; }
        public string TorderelKonto { get; set; }

        /// <summary>
        /// Neues KontoNummern erweitern.
        /// </summary>
        public void NEU_KontoNummernErweiternKonto(long BuKonto, string AltKonto, Faktoren faktoren)
        {
            if (faktoren.KrWechselAktiv)
            {
                // With the standard switch set, only accounts whose AltKonto lies above the
                // threshold are changed; any other account returns with KONTO untouched, since
                // this branch has no else.
                if (faktoren.KrWechselStandard)
                {
                    if (Convert.ToDouble(AltKonto) > Convert.ToDouble(faktoren.Neu_Skr_Bis_Sachkonten / faktoren.Multiplikator_Sachkonten))
                    {
                        // The account is scaled by the person-account multiplier and the method
                        // ends, so no second multiplication can follow.
                        KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Personenkonten);
                        return;
                    }
                }
                else
                {
                    // Accounts below the debtor start divided by the prefix multiplier count as
                    // ledger accounts; with, say, 10000000 and 100 the limit is 100000, so KONTO
                    // "8400" takes this branch.
                    if (Convert.ToDouble(KONTO) < Convert.ToDouble(faktoren.Neu_Skr_Von_Debitoren / faktoren.Multiplikator_Personenkonten_VorPraefix))
                    {
                        // Ledger case: with a multiplier of 100, "8400" becomes "840000"; the
                        // return keeps the person-account line below from also applying.
                        KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Sachkonten);
                        return;
                    }

                    // Anything at or above the limit, for example "200000" with the figures above,
                    // is scaled by the person-account multiplier instead.
                    KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Personenkonten);
                }
            }
            else
            {
                // With the switch off, the same split applies as in the non-standard branch above:
                // ledger multiplier below the limit and person-account multiplier otherwise.
                if (Convert.ToDouble(KONTO) < Convert.ToDouble(faktoren.Neu_Skr_Von_Debitoren / faktoren.Multiplikator_Personenkonten_VorPraefix))
                {
                    KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Sachkonten);
                    return;
                }
                KONTO = Convert.ToString(Convert.ToInt64(KONTO) * faktoren.Multiplikator_Personenkonten);
            }
        }

        /// <summary>
        /// Sets KONTO from BuKonto and ignores any value KONTO held before. A switch value of 0
        /// multiplies, so 4400 with factor 10 gives "44000"; every other value keeps "4400".
        /// </summary>
        public void KontoNummernErweiternSusaSachKto(int KrWechselAktiv, long BuKonto, long FaktorLaengeSachkonten)
        {
            KONTO = Convert.ToString(KrWechselAktiv == 0 ? BuKonto * FaktorLaengeSachkonten : BuKonto);
        }

        public void KontoNummernErweiternSusaPersKto(int KrWechselAktiv, long BuKonto, long FaktorLaengePersonenkonten)
        {
            // Both arms of the conditional compute the same product, so the result is always
            // BuKonto times the factor whatever KrWechselAktiv holds; 10000 with factor 10 gives
            // "100000".
            KONTO = Convert.ToString(KrWechselAktiv == 0 ? BuKonto * FaktorLaengePersonenkonten : BuKonto * FaktorLaengePersonenkonten);
        }

        /// <summary>
        /// Four columns with no separator after the last one; each call builds a new StringBuilder,
        /// so callers may append to it freely.
        /// </summary>
        public StringBuilder Header_Saldenliste_Summiert()

        {
            StringBuilder mystring = new StringBuilder();
            mystring.Append(value: "Konto" + ";");
            mystring.Append(value: "Bezeichnung" + ";");
            mystring.Append(value: "AB" + ";");
            mystring.Append(value: "Saldo");

            return mystring;
        }

        /// <summary>
        /// Thirty-three columns, each followed by a semicolon, in exactly the order TxtSaldenliste
        /// writes its values; changing one list without the other shifts every column after the
        /// change.
        /// </summary>
        public StringBuilder TxtHeaderSaldenliste_Summiert()
        {
            StringBuilder mystring = new StringBuilder();
            mystring.Append(value: "Kontonummer" + ";");
            mystring.Append(value: "EBWertSoll" + ";");
            mystring.Append(value: "EBWertHaben" + ";");
            mystring.Append(value: "MVZSoll1" + ";");
            mystring.Append(value: "MVZHaben1" + ";");
            mystring.Append(value: "MVZSoll2" + ";");
            mystring.Append(value: "MVZHaben2" + ";");
            mystring.Append(value: "MVZSoll3" + ";");
            mystring.Append(value: "MVZHaben3" + ";");
            mystring.Append(value: "MVZSoll4" + ";");
            mystring.Append(value: "MVZHaben4" + ";");
            mystring.Append(value: "MVZSoll5" + ";");
            mystring.Append(value: "MVZHaben5" + ";");
            mystring.Append(value: "MVZSoll6" + ";");
            mystring.Append(value: "MVZHaben6" + ";");
            mystring.Append(value: "MVZSoll7" + ";");
            mystring.Append(value: "MVZHaben7" + ";");
            mystring.Append(value: "MVZSoll8" + ";");
            mystring.Append(value: "MVZHaben8" + ";");
            mystring.Append(value: "MVZSoll9" + ";");
            mystring.Append(value: "MVZHaben9" + ";");
            mystring.Append(value: "MVZSoll10" + ";");
            mystring.Append(value: "MVZHaben10" + ";");
            mystring.Append(value: "MVZSoll11" + ";");
            mystring.Append(value: "MVZHaben11" + ";");
            mystring.Append(value: "MVZSoll12" + ";");
            mystring.Append(value: "MVZHaben12" + ";");
            mystring.Append(value: "MVZSoll13" + ";");
            mystring.Append(value: "MVZHaben13" + ";");
            mystring.Append(value: "MVZSoll14" + ";");
            mystring.Append(value: "MVZHaben14" + ";");
            mystring.Append(value: "MVZSoll15" + ";");
            mystring.Append(value: "MVZHaben15" + ";");

            return mystring;
        }

        /// <summary>
        /// Same four columns as Header_Saldenliste_Summiert, but with a trailing semicolon and
        /// returned as a string boxed in object, so callers need ToString or a cast.
        /// </summary>
        public object Header_Saldenliste_Alt()
        {
            string delimiter = ";";
            return "" + $"Konto{delimiter}" + $"Bezeichnung{delimiter}" + $"AB{delimiter}" + $"Saldo{delimiter}";
        }

        /// <summary>
        /// Same text as TxtHeaderSaldenliste_Summiert, returned as a string boxed in object instead
        /// of a StringBuilder.
        /// </summary>
        public object TxtHeaderSaldenliste()
        {
            string delimiter = ";";
            return "" + $"Kontonummer{delimiter}" + $"EBWertSoll{delimiter}" + $"EBWertHaben{delimiter}" +
                   $"MVZSoll1{delimiter}" + $"MVZHaben1{delimiter}" + $"MVZSoll2{delimiter}" +
                   $"MVZHaben2{delimiter}" + $"MVZSoll3{delimiter}" + $"MVZHaben3{delimiter}" +
                   $"MVZSoll4{delimiter}" + $"MVZHaben4{delimiter}" + $"MVZSoll5{delimiter}" +
                   $"MVZHaben5{delimiter}" + $"MVZSoll6{delimiter}" + $"MVZHaben6{delimiter}" +
                   $"MVZSoll7{delimiter}" + $"MVZHaben7{delimiter}" + $"MVZSoll8{delimiter}" +
                   $"MVZHaben8{delimiter}" + $"MVZSoll9{delimiter}" + $"MVZHaben9{delimiter}" +
                   $"MVZSoll10{delimiter}" + $"MVZHaben10{delimiter}" + $"MVZSoll11{delimiter}" +
                   $"MVZHaben11{delimiter}" + $"MVZSoll12{delimiter}" + $"MVZHaben12{delimiter}" +
                   $"MVZSoll13{delimiter}" + $"MVZHaben13{delimiter}" + $"MVZSoll14{delimiter}" +
                   $"MVZHaben14{delimiter}" + $"MVZSoll15{delimiter}" + $"MVZHaben15{delimiter}";
        }

        /// <summary>
        /// Builds one data line matching TxtHeaderSaldenliste; the faktoren argument is not read.
        /// Math.Round uses banker's rounding here, so 2.125 becomes 2.12, and interpolation formats
        /// with the current culture, so the decimal mark may be a comma. Trailing zeros are not
        /// padded: 1234.5 prints as 1234.5. A null KONTO yields an empty first field.
        /// </summary>
        public object TxtSaldenliste(Faktoren faktoren)
        {
            string delimiter = ";";
            return "" + $"{KONTO}{delimiter}" + $"{Math.Round(value: EbSoll, digits: 2)}{delimiter}" + $"{Math.Round(value: EbHaben, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll01, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Haben01, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll02, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben02, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Soll03, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben03, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll04, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Haben04, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll05, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben05, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Soll06, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben06, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll07, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Haben07, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll08, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben08, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Soll09, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben09, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll10, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Haben10, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll11, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben11, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Soll12, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben12, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll13, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Haben13, digits: 2)}{delimiter}" + $"{Math.Round(value: Soll14, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben14, digits: 2)}{delimiter}" +
                   $"{Math.Round(value: Soll15, digits: 2)}{delimiter}" + $"{Math.Round(value: Haben15, digits: 2)}{delimiter}";
        }

        /// <summary>
        /// Shows a modal OK/Cancel box naming the account and the row number i together with the
        /// exception message, and blocks until the user answers. OK returns "OK"; Cancel, Escape or
        /// closing the box returns an empty string, so callers should test for "OK" to continue
        /// with the next record.
        /// </summary>
        public object ErrorResult(Exception e, long i)
        {
            string resultString;

            DialogResult result = MessageBox.Show(text: "Die Saldenliste hat nicht den erwarteten Aufbau.\r\n\r\nSie können aber dennoch den Import durchführen. Bitte die Daten nach der Übernahme manuell prüfen.\r\n\r\n" +
                                                  "Fehler bei Konto: " + KONTO + " in Zeile: " + i + Environment.NewLine +
                                                  Environment.NewLine + "Fehlermeldung:" + Environment.NewLine + e.Message +
                                                  Environment.NewLine + Environment.NewLine +
                                                  "OK = Nächster Datensatz" + Environment.NewLine +
                                                  Environment.NewLine + "Abbrechen = Aufbereitung abbrechen",
                                                  caption: "Hinweis Saldenlisten",
                                                  buttons: MessageBoxButtons.OKCancel,
                                                  icon: MessageBoxIcon.Error,
                                                  defaultButton: MessageBoxDefaultButton.Button1);

            if (result == DialogResult.OK)
            {
                resultString = "OK";
            }
            else
            {
                resultString = "";
            }

            return resultString;
        }

        /// <summary>
        /// Stores the given values in the pair whose number equals Anzahl_Monate and overwrites
        /// rather than adds: Anzahl_Monate 3 with 150.0 and 20.0 sets Soll03 to 150 and Haben03 to
        /// 20. Values outside 1 to 12, such as 0 or 13, change no property.
        /// </summary>
        public void SaldoLetzterMonat(double Soll, double Haben, Faktoren faktoren)
        {
            // Twelve is tested first, but since the tests are exclusive the order does not change
            // the result.
            if (faktoren.Anzahl_Monate == 12)
            {
                Soll12 = Soll;
                Haben12 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 1)
            {
                Soll01 = Soll;
                Haben01 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 2)
            {
                Soll02 = Soll;
                Haben02 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 3)
            {
                Soll03 = Soll;
                Haben03 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 4)
            {
                Soll04 = Soll;
                Haben04 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 5)
            {
                Soll05 = Soll;
                Haben05 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 6)
            {
                Soll06 = Soll;
                Haben06 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 7)
            {
                Soll07 = Soll;
                Haben07 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 8)
            {
                Soll08 = Soll;
                Haben08 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 9)
            {
                Soll09 = Soll;
                Haben09 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 10)
            {
                Soll10 = Soll;
                Haben10 = Haben;
            }
            else if (faktoren.Anzahl_Monate == 11)
            {
                Soll11 = Soll;
                Haben11 = Haben;
            }
        }

        /// <summary>
        /// Returns Anzahl_Monate when it lies between 1 and 12 and otherwise hands back the WjMonat
        /// passed in, so Anzahl_Monate 0 with WjMonat 5 returns 5; no property of the row is
        /// touched.
        /// </summary>
        public int Saldo_LetzterMonat_WjMonat(int WjMonat, Faktoren faktoren)
        {
            if (faktoren.Anzahl_Monate == 12)
            {
                WjMonat = 12;
            }
            else if (faktoren.Anzahl_Monate == 1)
            {
                WjMonat = 1;
            }
            else if (faktoren.Anzahl_Monate == 2)
            {
                WjMonat = 2;
            }
            else if (faktoren.Anzahl_Monate == 3)
            {
                WjMonat = 3;
            }
            else if (faktoren.Anzahl_Monate == 4)
            {
                WjMonat = 4;
            }
            else if (faktoren.Anzahl_Monate == 5)
            {
                WjMonat = 5;
            }
            else if (faktoren.Anzahl_Monate == 6)
            {
                WjMonat = 6;
            }
            else if (faktoren.Anzahl_Monate == 7)
            {
                WjMonat = 7;
            }
            else if (faktoren.Anzahl_Monate == 8)
            {
                WjMonat = 8;
            }
            else if (faktoren.Anzahl_Monate == 9)
            {
                WjMonat = 9;
            }
            else if (faktoren.Anzahl_Monate == 10)
            {
                WjMonat = 10;
            }
            else if (faktoren.Anzahl_Monate == 11)
            {
                WjMonat = 11;
            }

            return WjMonat;
        }
    }

    /// <summary>
    /// Speichert alle eingegebenen Daten. Diese werden auch beim nächsten öffnen wieder angezeit. 
    /// </summary>
    public class SaveJson
    {
        /// <summary>
        /// System.Text.Json uses these property names as JSON keys by default, so renaming one
        /// changes the file format, and a file written earlier would no longer fill the renamed
        /// property.
        /// </summary>
        public int ArchivKonverter_BelegeAufbereiten { get; set; }

        /// <summary>
        /// This one is a string while the matching GDPdU value is an int, so it is written to the
        /// file as a JSON string and the other as a number.
        /// </summary>
        public string ArchivKonverter_BuKrTorderel { get; set; } = string.Empty;

        public string ArchivKonverter_PathImport { get; set; } = string.Empty;

        public string ArchivKonverter_PathExport { get; set; } = string.Empty;

        public bool ArchivKonverter_AkteIndivpfad { get; set; }

        public int GdpduKonverter_BelegeAufbereiten { get; set; }

        public int GdpduKonverter_BuKrTorderel { get; set; }

        public string GdpduKonverter_PathExport { get; set; } = string.Empty;

        public string GdpduKonverter_PathImport { get; set; } = string.Empty;

        public int GdpduKonverter_Pruefen { get; set; }

        public int GdpduKonverter_Speichern { get; set; }

        public bool GdpduKonverter_AkteIndivpfad { get; set; }
        /// <summary>
        /// A public parameterless constructor, used by the object initializers below and by
        /// System.Text.Json when it creates instances, next to the copy constructor.
        /// </summary>
        public SaveJson()
        {
        }

        /// <summary>
        /// Copies all twelve properties one by one; a property added to the class must also be
        /// added here or copies will lose it. A null argument throws NullReferenceException.
        /// </summary>
        public SaveJson(SaveJson existSaveJson)
        {
            GdpduKonverter_BuKrTorderel = existSaveJson.GdpduKonverter_BuKrTorderel;
            GdpduKonverter_BelegeAufbereiten = existSaveJson.GdpduKonverter_BelegeAufbereiten;
            GdpduKonverter_PathImport = existSaveJson.GdpduKonverter_PathImport;
            GdpduKonverter_PathExport = existSaveJson.GdpduKonverter_PathExport;
            GdpduKonverter_Pruefen = existSaveJson.GdpduKonverter_Pruefen;
            GdpduKonverter_Speichern = existSaveJson.GdpduKonverter_Speichern;
            GdpduKonverter_AkteIndivpfad = existSaveJson.GdpduKonverter_AkteIndivpfad;
            ArchivKonverter_BuKrTorderel = existSaveJson.ArchivKonverter_BuKrTorderel;
            ArchivKonverter_BelegeAufbereiten = existSaveJson.ArchivKonverter_BelegeAufbereiten;
            ArchivKonverter_PathImport = existSaveJson.ArchivKonverter_PathImport;
            ArchivKonverter_PathExport = existSaveJson.ArchivKonverter_PathExport;
            ArchivKonverter_AkteIndivpfad = existSaveJson.ArchivKonverter_AkteIndivpfad;
        }

        /// <summary>
        /// GDPdU values come from the arguments and archive values from parameterImport, so the
        /// shared file keeps the archive converter's last settings.
        /// </summary>
        public static void GdpduKonverter_Einstellungen_Speichern(string PathImport, string PathExport, int Belege, int Pruefen, int Speichern, bool AkteIndivpfad, int BuKr_Torderel, ParameterImport parameterImport)
        {
            SaveJson Einstellungen = new SaveJson
            {
                GdpduKonverter_BelegeAufbereiten = Belege,
                GdpduKonverter_BuKrTorderel = BuKr_Torderel,
                GdpduKonverter_PathExport = PathExport,
                GdpduKonverter_PathImport = PathImport,
                GdpduKonverter_Pruefen = Pruefen,
                GdpduKonverter_Speichern = Speichern,
                GdpduKonverter_AkteIndivpfad = AkteIndivpfad,
                ArchivKonverter_BelegeAufbereiten = parameterImport.ArchivKonverter_BelegeAufbereiten,
                ArchivKonverter_BuKrTorderel = parameterImport.ArchivKonverter_BuKrTorderel,
                ArchivKonverter_PathExport = parameterImport.ArchivKonverter_PathExport,
                ArchivKonverter_PathImport = parameterImport.ArchivKonverter_PathImport,
                ArchivKonverter_AkteIndivpfad = parameterImport.ArchivKonverter_AkteIndivpfad
            };

            // SpecialFolder.Personal is the user's Documents folder on Windows; File.WriteAllText
            // does not create the DesktopToolbox folder and throws DirectoryNotFoundException if
            // it is missing.
            string saveFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DesktopToolbox");
            string jsonString = System.Text.Json.JsonSerializer.Serialize(Einstellungen);
            // Replaces the whole file each time, which is why both converters' settings must be
            // gathered first.
            System.IO.File.WriteAllText(System.IO.Path.Combine(saveFolder, "konverter.json"), jsonString);
        }

        /// <summary>
        /// Mirror of the GDPdU method: archive values come from the arguments and GDPdU values from
        /// parameterImport. ToString on the string BuKr_Torderel returns the same text but throws
        /// if it is null.
        /// </summary>
        public static void ArchivKonverter_Einstellungen_Speichern(string PathImport, string PathExport, int Belege, string BuKr_Torderel, ParameterImport parameterImport, bool AkteIndivpfad)
        {
            SaveJson Einstellungen = new SaveJson
            {
                GdpduKonverter_BelegeAufbereiten = parameterImport.GdpduKonverter_BelegeAufbereiten,
                GdpduKonverter_BuKrTorderel = parameterImport.GdpduKonverter_BuKrTorderel,
                GdpduKonverter_PathExport = parameterImport.GdpduKonverter_PathExport,
                GdpduKonverter_PathImport = parameterImport.GdpduKonverter_PathImport,
                GdpduKonverter_Pruefen = parameterImport.GdpduKonverter_Pruefen,
                GdpduKonverter_Speichern = parameterImport.GdpduKonverter_Speichern,
                GdpduKonverter_AkteIndivpfad = parameterImport.GdpduKonverter_AkteIndivpfad,
                ArchivKonverter_BelegeAufbereiten = Belege,
                ArchivKonverter_BuKrTorderel = BuKr_Torderel.ToString(),
                ArchivKonverter_PathExport = PathExport,
                ArchivKonverter_PathImport = PathImport,
                ArchivKonverter_AkteIndivpfad = AkteIndivpfad
            };

            string saveFolder = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "DesktopToolbox");
            string jsonString = System.Text.Json.JsonSerializer.Serialize(Einstellungen);
            // Writes the same file as the GDPdU method, so whichever save runs last decides the
            // full file content.
            System.IO.File.WriteAllText(System.IO.Path.Combine(saveFolder, "konverter.json"), jsonString);
        }
    }

    public class Statics
    {
        /// <summary>
        /// Static, so every caller in the process shares one value; it starts as false.
        /// </summary>
        public static bool IsVorabstand { get; set; } = false;
    }

    public class StatusBarValues
    {
        /// <summary>
        /// The control created here is replaced by the constructor, which is the only constructor,
        /// so the setters always act on the caller's progress bar.
        /// </summary>
        private System.Windows.Forms.ToolStripProgressBar ProgressBarDLL { get; set; } = new System.Windows.Forms.ToolStripProgressBar();

        private ToolStripLabel MyTsLabel1;
        private ToolStripLabel MyTsLabel2;
        private ToolStripLabel MyTsLabel3;

        /// <summary>
        /// Keeps references to the caller's controls; later setter calls change those very
        /// controls. The setters call no Invoke, so callers on other threads have to marshal to the
        /// UI thread first.
        /// </summary>
        public StatusBarValues(ref ToolStripProgressBar ProgressBar, ref ToolStripLabel TsLabel1, ref ToolStripLabel TsLabel2, ref ToolStripLabel TsLabel3)
        {
            ProgressBarDLL = ProgressBar;
            MyTsLabel1 = TsLabel1;
            MyTsLabel2 = TsLabel2;
            MyTsLabel3 = TsLabel3;
        }

        /// <summary>
        /// ToolStripProgressBar.Value throws ArgumentOutOfRangeException outside Minimum to
        /// Maximum, so raise the maximum first: SetProgressMaxValue("500") and then
        /// SetProgressValue(250). Every setter returns null.
        /// </summary>
        public object SetProgressValue(int value)
        {
            ProgressBarDLL.Value = value;
            return null;
        }

        public object SetTsLabel1(string value)
        {
            MyTsLabel1.Text = value;
            return null;
        }

        public object SetTsLabel2(string value)
        {
            MyTsLabel2.Text = value;
            return null;
        }

        public object SetTsLabel3(string value)
        {
            MyTsLabel3.Text = value;
            return null;
        }

        /// <summary>
        /// Convert.ToInt32 turns null into 0 and throws FormatException on non-numeric text; the
        /// new maximum takes effect before any later value is set.
        /// </summary>
        public object SetProgressMaxValue(string value)
        {
            ProgressBarDLL.Maximum = Convert.ToInt32(value);
            return null;
        }
    }
}
