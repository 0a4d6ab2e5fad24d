/*
 * Writes lists of Synomex data items into SQL Server tables and empties those tables ahead of an
 * export. Insert_To_SqlDatabase picks an insert statement from the project resources by table
 * name. For each item it may run a table-specific Update_ call, then fills the shared command
 * through SetParams and executes it. A failed row is reported in a message box and the loop moves
 * on. Clear_Tables runs an unfiltered DELETE on every table whose flag is set in the Faktoren
 * object. Both methods use the connection properties and Conn, and Clear_Before_Insert decides
 * whether most of the Update_ calls run.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;


namespace TelroVo.Toolbox.ExportToolbox.Ausgabe
{
    public partial class DtbSqlServer
    {
        /// <summary>
        /// Clear_Tables uses this as the Database value of the connection string for its DELETE
        /// statements. The first connection Clear_Tables opens leaves it out and connects at server
        /// level.
        /// </summary>
        public string Dbo { get; set; }
        /// <summary>
        /// Clear_Tables joins Server, User and Password into its connection strings as plain key =
        /// value pairs separated by semicolons.
        /// </summary>
        public string Server { get; set; }
        public string User { get; set; }
        public string Password { get; set; }
        /// <summary>
        /// Shared connection for inserts. Insert_To_SqlDatabase reconnects through
        /// Connect_To_SqlDatabase when Conn is null or Closed, and closes it again at the end of
        /// every call. Clear_Tables assigns it a connection that it opens and disposes at once.
        /// </summary>
        public SqlConnection Conn { get; set; }

        /// <summary>
        /// When true, Insert_To_SqlDatabase skips the Update_ calls that are guarded by this flag.
        /// The StammMandant, StammPersonal, SteuerSL and ZahlungsKonditionen cases call their
        /// Update_ method either way.
        /// </summary>
        public bool Clear_Before_Insert { get; set; }

        /// <summary>
        /// Inserts every item of list into the table named by TabelleName. Every element must be of
        /// the Synomex type that the matching case casts to, or the foreach throws
        /// InvalidCastException. faktoren supplies the client number and year range used by the
        /// Update_ calls and by most SetParams calls. An unknown table name inserts nothing.
        /// </summary>
        public void Insert_To_SqlDatabase(Synomex.Faktoren faktoren, List<Synomex.IDataItem> list, string TabelleName)
        {
            // One command serves the whole list. Its text is set once per case, and SetParams
            // refills it before each ExecuteNonQuery.
            SqlCommand ComSQL = new SqlCommand();

            // The state is compared by its enum name, so only a null connection or one reporting
            // exactly Closed causes a reconnect.
            if (this.Conn == null || this.Conn.State.ToString() == "Closed")
            {
                // A timeout of 0 lets a command run without a time limit. It is set only in this
                // branch; otherwise the command keeps the SqlCommand default of 30 seconds.
                ComSQL.CommandTimeout = 0;
                // The command is bound to this.Conn only after this call, so it uses whatever
                // connection Connect_To_SqlDatabase leaves in Conn.
                Connect_To_SqlDatabase();
            }
            ComSQL.Connection = this.Conn;

            // Matching is exact and case-sensitive. A name that differs only in case falls through
            // to default and writes nothing.
            switch (TabelleName)
            {
                case "StammMandant":
                    {
                        // string.Format puts TabelleName wherever the resource text has a {0}
                        // placeholder. Braces in the resource that do not form a valid placeholder
                        // make string.Format throw FormatException.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Mandant, TabelleName);
                        // The cast happens on each element, so a foreign element throws partway
                        // through the list, after the earlier rows have already been inserted.
                        foreach (Synomex.AddMandant item in list)
                        {
                            // This call is not guarded by Clear_Before_Insert and repeats for
                            // every item with the same client number. A list of three clients
                            // calls it three times with identical arguments.
                            this.Update_StammMandant(TabelleName, Convert.ToInt64(faktoren.MandantNummer));
                            // This SetParams overload takes faktoren as well, so the inserted row
                            // can carry values from both the item and the export settings.
                            this.SetParams(ComSQL, item, faktoren);
                            // The try covers only ExecuteNonQuery. An exception from the Update_
                            // call or from SetParams is not caught here and leaves the method.
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                // The row is not inserted. The message box blocks until it is
                                // dismissed, after which the loop continues with the next item, so
                                // each failed row shows its own box.
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        // Closing here means the next call normally finds Conn Closed and
                        // reconnects, which also sets the unlimited timeout again.
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "Wirtschaftsjahre":
                    {
                        // The same pattern as StammMandant, but this case's Update_ call is
                        // limited to the first item and passes the year range JahrVon to JahrBis.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Wirtschaftsjahre, TabelleName);
                        foreach (Synomex.Wirtschaftsjahre item in list)
                        {
                            // Fiscal years are replaced for the range JahrVon to JahrBis of this
                            // client, not per item. The removal runs only once, before the first
                            // item in the list.
                            if (this.Clear_Before_Insert == false && object.ReferenceEquals(item, list[0]))
                            {
                                // If the object at index 0 also appears later in list,
                                // ReferenceEquals matches it again and this call repeats at that
                                // position. An empty list never enters the loop, so list[0] is
                                // never read.
                                this.Update_Wirtschaftsjahre(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, faktoren.JahrBis);
                            }

                            this.SetParams(ComSQL, item, faktoren);


                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                // Name1 is added to the error text so the user can tell which
                                // fiscal year row failed.
                                System.Windows.Forms.MessageBox.Show(E.Message + "\r\nName1: " + item.Name1, TabelleName);
                            }

                        }
                        // Conn is closed only after every item has been tried, whether or not some
                        // of them failed.
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "StammSachkonten":
                    {
                        // The account master tables below all follow one scheme: a guarded
                        // per-item Update_ call keyed by account, then the insert.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Stamm_Sachkonten, TabelleName);
                        foreach (Synomex.AddSachkonto item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                // This runs once per item and is keyed by client, JahrVon and
                                // KONTO; JahrBis is not passed. For items with KONTO 1200 and 1400
                                // it is called twice, once for each account, with the same client
                                // number and JahrVon.
                                this.Update_Stammdaten_Fibu(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO);
                            }
                            this.SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                // KONTO is added to the error text to identify the failed account.
                                System.Windows.Forms.MessageBox.Show(E.Message + "\r\nKonto: " + item.KONTO, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "StammUnterkonten":
                    {
                        // Sub-accounts use their own Update_ method because a row is identified by
                        // KONTO and UKTO_KONTONR together.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Stamm_Unterkonten, TabelleName);
                        foreach (Synomex.AddUnterkonto item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                // Both account numbers are passed, so the call targets one
                                // sub-account of one main account in the year JahrVon.
                                this.Update_StammUnterkonto(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO, item.UKTO_KONTONR);
                            }
                            this.SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message + "\r\nKonto: " + item.KONTO, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "StammDebitoren":
                    {
                        // Debtors reuse Update_Stammdaten_Fibu from the general-ledger case; only
                        // the TabelleName argument tells the calls apart.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Stamm_Debitoren, TabelleName);
                        foreach (Synomex.AddPersonenkonto item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                // The same call as for StammSachkonten, with StammDebitoren as the
                                // table name.
                                this.Update_Stammdaten_Fibu(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO);
                            }

                            this.SetParams(ComSQL, item, faktoren);

                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message + "\r\nKonto: " + item.KONTO, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "StammKreditoren":
                    {
                        // Creditors follow the same shape as debtors, through
                        // Update_Stammdaten_Fibu with the StammKreditoren table name.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Stamm_Kreditoren, TabelleName);
                        foreach (Synomex.AddKreditoren item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                this.Update_Stammdaten_Fibu(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO);
                            }

                            this.SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message + "\r\nKonto: " + item.KONTO, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "KontenblattSachkonten":
                    {
                        // The three Kontenblatt cases share Update_Kontenblatt, which is keyed
                        // down to the single booking through m_BuchungsId.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Kontenblatt_Sachkonten, TabelleName);
                        foreach (Synomex.AddKontenSachkonten item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                // Besides client, JahrVon and KONTO, the booking id is passed, so
                                // each call concerns one posting line and not the whole account.
                                this.Update_Kontenblatt(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO, item.m_BuchungsId);
                            }

                            // This is the same SetParams method that other cases call through
                            // this.
                            SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "KontenblattDebitoren":
                    {
                        // Debtor account sheets go through the same Update_Kontenblatt call, with
                        // KontenblattDebitoren as the table name.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Kontenblatt_Debitoren, TabelleName);
                        foreach (Synomex.AddKontenDebitoren item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                this.Update_Kontenblatt(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO, item.m_BuchungsId);
                            }
                            SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "KontenblattKreditoren":
                    {
                        // Creditor account sheets go through the same Update_Kontenblatt call,
                        // with KontenblattKreditoren as the table name.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Kontenblatt_Kreditoren, TabelleName);
                        foreach (Synomex.AddKontenKreditoren item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                this.Update_Kontenblatt(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO, item.m_BuchungsId);
                            }
                            SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                // No caption is passed here, so this box has no title naming the
                                // table, unlike the other cases.
                                System.Windows.Forms.MessageBox.Show(E.Message);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "SaldenlisteDebitoren":
                    {
                        // The three Saldenliste cases share Update_Saldenlisten, keyed by client,
                        // JahrVon and KONTO.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Saldenliste_Debitoren, TabelleName);
                        foreach (Synomex.AddSaldoDebitoren item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                // This runs once per item when Clear_Before_Insert is false, so a
                                // balance list of n accounts makes n calls.
                                this.Update_Saldenlisten(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO);
                            }


                            this.SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }

                case "SaldenlisteKreditoren":
                    {
                        // Creditor balances use the same per-account pattern as debtor balances.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Saldenliste_Kreditoren, TabelleName);
                        foreach (Synomex.AddSaldoKreditoren item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                this.Update_Saldenlisten(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO);
                            }

                            this.SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }

                case "SaldenlisteSachkonten":
                    {
                        // Ledger balances use the same per-account pattern as debtor balances.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Saldenliste_Sachkonten, TabelleName);
                        foreach (Synomex.AddSaldoSachkonten item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                this.Update_Saldenlisten(TabelleName, Convert.ToInt64(faktoren.MandantNummer), faktoren.JahrVon, item.KONTO);
                            }

                            this.SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }

                case "OffenePostenDebitoren":
                    {
                        // The open item and cleared item cases call Update_OffenePosten only for
                        // the first item and pass nothing but the client number.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_OffenePosten_Debitoren, TabelleName);
                        foreach (Synomex.AddOffenerPostenDebitoren item in list)
                        {
                            if (this.Clear_Before_Insert == false && object.ReferenceEquals(item, list[0]))
                            {
                                // Open items are removed by client number alone. The removal is
                                // therefore not limited to the current item's account or year, and
                                // it runs only before the first item in list.
                                this.Update_OffenePosten(TabelleName, Convert.ToInt64(faktoren.MandantNummer));
                            }
                            SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "OffenePostenKreditoren":
                    {
                        // Creditor open items follow the debtor open item case, with their own
                        // table name.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_OffenePosten_Kreditoren, TabelleName);
                        foreach (Synomex.AddOffenerPostenKreditoren item in list)
                        {
                            if (this.Clear_Before_Insert == false && object.ReferenceEquals(item, list[0]))
                            {
                                this.Update_OffenePosten(TabelleName, Convert.ToInt64(faktoren.MandantNummer));
                            }
                            this.SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "AusgeziffertePostenDebitoren":
                    {
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_AusgeziffertePosten_Debitoren, TabelleName);
                        // Elements are read as the list's declared type and cast inside the loop.
                        // A foreign element still throws InvalidCastException, here at the
                        // explicit cast.
                        foreach (var item in list)
                        {
                            Synomex.AddAusgeziffertDebitoren datty = (Synomex.AddAusgeziffertDebitoren)item;
                            if (this.Clear_Before_Insert == false && object.ReferenceEquals(item, list[0]))
                            {
                                // Cleared items reuse Update_OffenePosten with the
                                // AusgeziffertePostenDebitoren table name, so they get the same
                                // client-wide, first-item-only treatment as open items.
                                this.Update_OffenePosten(TabelleName, Convert.ToInt64(faktoren.MandantNummer));
                            }
                            SetParams(ComSQL, datty, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "AusgeziffertePostenKreditoren":
                    {
                        // Creditor cleared items also call Update_OffenePosten, with the
                        // AusgeziffertePostenKreditoren table name.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_AusgeziffertePosten_Kreditoren, TabelleName);
                        foreach (Synomex.AddAusgeziffertKreditoren item in list)
                        {
                            if (this.Clear_Before_Insert == false && object.ReferenceEquals(item, list[0]))
                            {
                                this.Update_OffenePosten(TabelleName, Convert.ToInt64(faktoren.MandantNummer));
                            }
                            this.SetParams(ComSQL, item, faktoren);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "Kost1":
                    {
                        // Cost centre tables pass no year to their Update_ method, and they call
                        // the SetParams overload that takes no faktoren.
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Stamm_Kost1, TabelleName);
                        foreach (Synomex.AddKostenstellen item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                // Nummer is converted to Int64 for the key, so it must hold a
                                // value Convert.ToInt64 accepts.
                                this.Update_StammKost1(TabelleName, Convert.ToInt64(faktoren.MandantNummer), Convert.ToInt64(item.Nummer));
                            }
                            // This overload receives only the item, so the inserted row takes all
                            // its values from the item.
                            this.SetParams(ComSQL, item);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "Kost2":
                    {
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Stamm_Kost2, TabelleName);
                        foreach (Synomex.AddKostentraeger item in list)
                        {
                            if (this.Clear_Before_Insert == false)
                            {
                                // The same as Kost1, with Update_StammKost2 keyed by client and
                                // Nummer.
                                this.Update_StammKost2(TabelleName, Convert.ToInt64(faktoren.MandantNummer), Convert.ToInt64(item.Nummer));
                            }
                            this.SetParams(ComSQL, item);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "StammPersonal":
                    {
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_Stamm_Personal, TabelleName);
                        foreach (Synomex.AddPersonalstamm item in list)
                        {
                            // This is not guarded by Clear_Before_Insert and runs for every
                            // employee, keyed by client and PersNummer.
                            this.Update_StammPersonal(TabelleName, Convert.ToInt64(faktoren.MandantNummer), item.PersNummer);
                            this.SetParams(ComSQL, item);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "SteuerSL":
                    {
                       ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_SteuerSL, TabelleName);
                        foreach (Synomex.SteuerSL item in list)
                        {
                            // This is unguarded and runs for every tax key. Nummer is converted to
                            // Int32 here, not Int64 as in the cost centre cases.
                            this.Update_SteuerSL(TabelleName,Convert.ToInt64(faktoren.MandantNummer),Convert.ToInt32(item.Nummer));
                            this.SetParams(ComSQL, item);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                case "ZahlungsKonditionen":
                    {
                        ComSQL.CommandText = string.Format(global::TelroVo.Toolbox.ExportToolbox.Ausgabe.Properties.Resources.SQL_Insert_ZahlungsKonditionen, TabelleName);
                        foreach (Synomex.ZahlungsKonditionen item in list)
                        {
                            // This is unguarded and runs for every payment term. It is keyed only
                            // by Nummer, with no client number.
                            this.Update_ZahlungsKonditionen(TabelleName, Convert.ToInt32(item.Nummer));
                            this.SetParams(ComSQL, item);
                            try
                            {
                                ComSQL.ExecuteNonQuery();

                            }
                            catch (Exception E)
                            {
                                System.Windows.Forms.MessageBox.Show(E.Message, TabelleName);
                            }
                        }
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
                default:
                    {
                        // An unmatched table name still closes Conn and disposes the command, so
                        // the connection state after the call matches every other case.
                        Conn.Close();
                        ComSQL.Dispose();
                        break;
                    }
            }
        }

        /// <summary>
        /// Deletes every row from each export table whose flag is set in faktoren. The table names
        /// match the cases of Insert_To_SqlDatabase. The deletes run in a fixed order on a separate
        /// connection to the database named by Dbo.
        /// </summary>
        public void Clear_Tables(Synomex.Faktoren faktoren)
        {
            // This connection string names no database, so opening it only reaches the server.
            string strConn = "Server = " + this.Server + " ; User Id = " + this.User + " ; Password = " + this.Password;

            // The using block disposes the connection right after Open. An Open failure throws
            // from here, outside the try, so it reaches the caller without a message box.
            // Afterwards Conn holds a closed, disposed connection, which Insert_To_SqlDatabase
            // treats as Closed and replaces.
            using (Conn = new SqlConnection(strConn))
            {
                Conn.Open();
            }

            // It starts as null so the finally block can tell whether a connection was ever
            // created.
            SqlConnection My_Sqladramcon = null;
            try
            {
                My_Sqladramcon = new SqlConnection("Server = " + this.Server + " ; Database = " + this.Dbo + " ; User Id = " + this.User + " ; Password = " + this.Password);
                // A newly constructed SqlConnection reports Closed, so this branch runs and opens
                // a second instance built from the same string.
                if (My_Sqladramcon.State.ToString() == "Closed")
                {
                    My_Sqladramcon = new SqlConnection("Server = " + this.Server + " ; Database = " + this.Dbo + " ; User Id = " + this.User + " ; Password = " + this.Password);
                    My_Sqladramcon.Open();
                }
                string strsql;
                string mytable = string.Empty;
                // The DELETE block runs only on an open connection; if Open succeeded without
                // throwing, this holds.
                if (My_Sqladramcon.State == System.Data.ConnectionState.Open)
                {
                    // Each block below deletes every row of one fixed table, with no filter by
                    // client or year, unlike the keyed Update_ calls in Insert_To_SqlDatabase.
                    if (faktoren.ChkAusgezifferteDebitoren == true)
                    {
                        mytable = "AusgeziffertePostenDebitoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        // The table name is a fixed literal, so the statement text depends only on
                        // which flags are set.
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        // Each DELETE runs without a transaction. If a later one throws, the
                        // tables already emptied stay empty and the remaining flags are not
                        // processed.
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // ChkAusgezifferteKreditoren empties the creditor cleared items table, the
                    // counterpart of the block above.
                    if (faktoren.ChkAusgezifferteKreditoren == true)
                    {
                        mytable = "AusgeziffertePostenKreditoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // The flag is named ChkDebitoren, but the table it empties is StammDebitoren.
                    if (faktoren.ChkDebitoren == true)
                    {
                        mytable = "StammDebitoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // The three Kontenblatt flags each empty the account sheet table of the same
                    // name.
                    if (faktoren.ChkKontenblattDebitoren == true)
                    {
                        mytable = "KontenblattDebitoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    if (faktoren.ChkKontenblattKreditoren == true)
                    {
                        mytable = "KontenblattKreditoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    if (faktoren.ChkKontenblattSachkonten == true)
                    {
                        mytable = "KontenblattSachkonten";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // Kost1 and Kost2 are emptied under flags of the same names.
                    if (faktoren.ChkKost1 == true)
                    {
                        mytable = "Kost1";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    if (faktoren.ChkKost2 == true)
                    {
                        mytable = "Kost2";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // ChkKreditoren maps to the StammKreditoren table, the same naming as
                    // ChkDebitoren.
                    if (faktoren.ChkKreditoren == true)
                    {
                        mytable = "StammKreditoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // The two open item flags empty their tables completely, for every client,
                    // while Update_OffenePosten is called with a single client number.
                    if (faktoren.ChkOffenePostenDebitoren == true)
                    {
                        mytable = "OffenePostenDebitoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    if (faktoren.ChkOffenePostenKreditoren == true)
                    {
                        mytable = "OffenePostenKreditoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // ChkPersonalstamm maps to the StammPersonal table.
                    if (faktoren.ChkPersonalstamm == true)
                    {
                        mytable = "StammPersonal";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // ChkSachkonten maps to StammSachkonten.
                    if (faktoren.ChkSachkonten == true)
                    {
                        mytable = "StammSachkonten";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // The three Saldenliste flags empty the balance list tables of the same name.
                    if (faktoren.ChkSaldenlisteDebitoren == true)
                    {
                        mytable = "SaldenlisteDebitoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    if (faktoren.ChkSaldenlisteKreditoren == true)
                    {
                        mytable = "SaldenlisteKreditoren";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    if (faktoren.ChkSaldenlisteSachkonten == true)
                    {
                        mytable = "SaldenlisteSachkonten";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // This one flag clears two tables, SteuerSL and then ZahlungsKonditionen.
                    if (faktoren.ChkSslZkd == true)
                    {
                        mytable = "SteuerSL";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();


                        mytable = "ZahlungsKonditionen";
                        // This second command gets no CommandTimeout, so it keeps the 30 second
                        // default, while every other DELETE here has no limit.
                        SqlCommand SqlYourHtml2 = new SqlCommand();
                        SqlYourHtml2.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;

                        SqlYourHtml2.CommandText = strsql;

                        SqlYourHtml2.ExecuteNonQuery();
                    }

                    // ChkUnterkonten maps to StammUnterkonten.
                    if (faktoren.ChkUnterkonten == true)
                    {
                        mytable = "StammUnterkonten";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // ChkProgFibu maps to the Wirtschaftsjahre table.
                    if (faktoren.ChkProgFibu == true)
                    {
                        mytable = "Wirtschaftsjahre";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                    // The client master table is emptied last, after every other flagged table.
                    if (faktoren.ChkMandant == true)
                    {
                        mytable = "StammMandant";
                        SqlCommand SqlYourHtml = new SqlCommand();
                        SqlYourHtml.CommandTimeout = 0;
                        SqlYourHtml.Connection = My_Sqladramcon;
                        strsql = "DELETE  from " + mytable;
                        SqlYourHtml.CommandText = strsql;
                        SqlYourHtml.ExecuteNonQuery();
                    }

                }

            }

            catch (Exception E)
            { 


                // This closes the shared Conn, not the connection the DELETEs ran on; that one is
                // released in finally.
                this.Conn.Close();
                // The message box shows the error text under the caption Tabellen löschen with a
                // stop icon. The method then returns normally, so the caller sees no exception.
                System.Windows.Forms.MessageBox.Show(E.Message, "Tabellen löschen", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Hand);
            }
            finally
            {
                // My_Sqladramcon is null here only if building the first connection threw.
                // Otherwise the last instance assigned is disposed, whether the deletes succeeded
                // or not.
                if (My_Sqladramcon != null)
                {
                    My_Sqladramcon.Dispose();
                }
            }
        }

    }

}
