/*
 * Reads client lists, fiscal years and per-account balances from a SQL Server database. The
 * constructor decodes a Base64, pipe-separated connection description into an ADO.NET connection
 * string. Each query method then opens its own connection with that string. GetMandanten lists
 * clients, GetWJMandant lists one client's fiscal years, and GetSalden returns that client's
 * account balances for one fiscal year as SaldoAkteDALTETEC objects. Query errors are shown in a
 * message box instead of being thrown, so each list method still returns a list, possibly empty or
 * partial.
 */
using System.Collections.Generic;
using System;
using System.Data.SqlClient;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Text;

namespace TelroVo.Toolbox.Saldenabgleich.AkteDALTETECSalden
{
    public class SaldenAkteDALTETEC
    {        
        /// <summary>
        /// Built connection string. It stays null when the constructor argument is null, empty or
        /// not valid Base64, and is empty when the decoded text does not have four parts.
        /// </summary>
        private readonly string _ConnectionString;
        /// <summary>
        /// Set to 30 seconds only after BuildConnectionString returns, so it stays 0 if decoding
        /// failed or no argument was given.
        /// </summary>
        private readonly int _CommandTimeout;
        /// <summary>
        /// True only when a non-empty connection string was built; no connection is opened here, so
        /// it does not mean the server can be reached.
        /// </summary>
        public bool ConnectionOk { get; private set; }
        /// <summary>
        /// Holds the decoded pipe-separated text, not the built ADO.NET string;
        /// BuildConnectionString sets it before splitting.
        /// </summary>
        public string ConnectionString { get; private set; }

        /// <summary>
        /// Never throws for bad input: a null, empty or undecodable argument just leaves
        /// ConnectionOk false.
        /// </summary>
        public SaldenAkteDALTETEC(string connectionstring)
        {
            ConnectionOk = false;
            if (!string.IsNullOrEmpty(connectionstring))
            {
                try
                {
                    // A Base64 error from DecodeBase64 throws here and lands in the catch below.
                    _ConnectionString =BuildConnectionString(connectionstring);
                    _CommandTimeout = 30;
                    if (!string.IsNullOrEmpty(_ConnectionString)) ConnectionOk = true;
                }
                catch
                {
                    ConnectionOk = false;
                }
            }
        }

        /// <summary>
        /// Expects the decoded text as server|catalog|user|password; for example "srv|db|u|p" gives
        /// Data Source=srv, user id=u, password=p and Initial Catalog=db. Any other part count,
        /// such as three or five, returns an empty string.
        /// </summary>
        private string BuildConnectionString(string connectionstring)
        {
            ConnectionString = DecodeBase64(connectionstring); 

            string[] cn = ConnectionString.Split('|');
            if (cn.Count() == 4)
            {
                return ("Data Source=" + cn[0] + ";" +
                    "user id=" + cn[2] + ";" +
                    "password=" + cn[3] + ";" +
                    "Persist Security Info=True;" +
                    "Initial Catalog=" + cn[1] + ";" +
                    "MultipleActiveResultSets=True");
            }
            else
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Convert.FromBase64String throws FormatException on text that is not valid Base64; the
        /// constructor relies on that reaching its catch.
        /// </summary>
        private string DecodeBase64(string value)
        {

            byte[] data = Convert.FromBase64String(value); 
                                                           
            return System.Text.Encoding.UTF8.GetString(data);

        }

        public List<string> GetMandanten()
        {
            // Each row yields "number|short name", leaving out rows flagged dbKanzlei and numbers
            // of zero or below; the number is the dlNr that GetWJMandant and GetSalden filter on.
            string sql = @"SELECT CAST(m.dlNr AS NVARCHAR(10)) + '|' + m.dsKurzname AS Mandant, m.dlNr, m.dsKurzname 
                            FROM dbo.tTempMandantenBrowser m 
                            WHERE m.dbKanzlei = 0
                            AND m.dlNr > 0
                            ORDER BY m.dlNr";

            var mandanten = new List<string>();
            try
            {
                using (var cn = new SqlConnection(_ConnectionString))
                {
                    cn.Open();
                    using (var cmd = new SqlCommand(sql, cn) { CommandType = CommandType.Text, CommandTimeout = _CommandTimeout })
                    {
                        using (var rd = cmd.ExecuteReader())
                        {
                            while (rd.Read())
                            {
                                var mandant = rd.GetString(0);
                                _ = rd.GetInt32(1);
                                _ = rd.GetString(2);

                                mandanten.Add(mandant);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are shown rather than thrown, so the caller receives whatever rows were
                // read before the failure.
                MessageBox.Show("Fehler beim Lesen der Mandanten" + Environment.NewLine + Environment.NewLine + ex.Message, "Saldenabgleich", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            return mandanten;

            
        }

        public List<SaldoAkteDALTETEC> GetSalden(long mandantenr, DateTime wjvon,DateTime wjbis)
        {
            // The inner query sums each account's amounts over twelve months plus the closing
            // period, using only rows with flDevisenWaehr null and VZ_DEM_EUR = 1. EBSaldo nets
            // Soll minus Haben for VZ_Typ 0, JVZSoll and JVZHaben total each side for VZ_Typ 1,
            // and EndSaldo nets all types. Example: a type 0 row of 100 minus 40 and a type 1 row
            // with Soll 30, Haben 10 give EBSaldo 60, JVZSoll 30, JVZHaben 10, EndSaldo 80.
            string sql = @"SELECT 
	                            CAST(sk.Sk_Nr AS INT) AS SK_Nr,
	                            ISNULL(sk.Sk_Bezeichnung, rk.Rk_Bezeichnung)	AS Bezeichnung,
                                ISNULL(sk.Sk_Art, rk.Rk_Art)	AS KtoArt,
	                            CAST(SK_Saldo.EBSaldo AS DECIMAL(18,2))  AS EBSaldo,
	                            CAST(SK_Saldo.JVZSoll AS DECIMAL(18,2))  AS	JVZSoll,
	                            CAST(SK_Saldo.JVZHaben AS DECIMAL(18,2)) AS JVZHaben,
	                            CAST(SK_Saldo.EndSaldo AS DECIMAL(18,2)) AS	EndSaldo
                            FROM dbo.Stammkonto sk 
	                        INNER JOIN dbo.Rahmenkonto rk ON rk.Rk_Id = sk.Rk_Id
	                        INNER JOIN (SELECT sk.WJ_Id, vz.Sk_Id, sk.Sk_Nr,
					                        SUM(CASE WHEN vz.VZ_Typ = 0 
					                        THEN (vz.VZ_SollMonat1 - vz.VZ_HabenMonat1)+(vz.VZ_SollMonat2 - vz.VZ_HabenMonat2)+(vz.VZ_SollMonat3 - vz.VZ_HabenMonat3)+(vz.VZ_SollMonat4 - vz.VZ_HabenMonat4)
					                        +(vz.VZ_SollMonat5 - vz.VZ_HabenMonat5)+(vz.VZ_SollMonat6 - vz.VZ_HabenMonat6)+(vz.VZ_SollMonat7 - vz.VZ_HabenMonat7)+(vz.VZ_SollMonat8 - vz.VZ_HabenMonat8)
					                        +(vz.VZ_SollMonat9 - vz.VZ_HabenMonat9)+(vz.VZ_SollMonat10 - vz.VZ_HabenMonat10)+(vz.VZ_SollMonat11 - vz.VZ_HabenMonat11)+(vz.VZ_SollMonat12 - vz.VZ_HabenMonat12)
					                        +(vz.VZ_SollAbschluss - vz.VZ_HabenAbschluss) 
					                        ELSE 0 END) AS EBSaldo,
					                        SUM(CASE WHEN vz.VZ_Typ = 1 
					                        THEN (vz.VZ_SollMonat1 + vz.VZ_SollMonat2 + vz.VZ_SollMonat3 + vz.VZ_SollMonat4 + vz.VZ_SollMonat5 + vz.VZ_SollMonat6 
						                         +vz.VZ_SollMonat7 + vz.VZ_SollMonat8 + vz.VZ_SollMonat9 + vz.VZ_SollMonat10 + vz.VZ_SollMonat11 + vz.VZ_SollMonat12 + vz.VZ_SollAbschluss)  
					                        ELSE 0 END) AS JVZSoll,
					                        SUM(CASE WHEN vz.VZ_Typ = 1 
					                        THEN (vz.VZ_HabenMonat1 + vz.VZ_HabenMonat2 + vz.VZ_HabenMonat3 + vz.VZ_HabenMonat4 + vz.VZ_HabenMonat5 + vz.VZ_HabenMonat6
					                             +vz.VZ_HabenMonat7 + vz.VZ_HabenMonat8 + vz.VZ_HabenMonat9 + vz.VZ_HabenMonat10 + vz.VZ_HabenMonat11 + vz.VZ_HabenMonat12 + vz.VZ_HabenAbschluss)  
					                        ELSE 0 END) AS JVZHaben,
					                        SUM((vz.VZ_SollMonat1 - vz.VZ_HabenMonat1)+(vz.VZ_SollMonat2 - vz.VZ_HabenMonat2)+(vz.VZ_SollMonat3 - vz.VZ_HabenMonat3)+(vz.VZ_SollMonat4 - vz.VZ_HabenMonat4)
					                        +(vz.VZ_SollMonat5 - vz.VZ_HabenMonat5)+(vz.VZ_SollMonat6 - vz.VZ_HabenMonat6)+(vz.VZ_SollMonat7 - vz.VZ_HabenMonat7)+(vz.VZ_SollMonat8 - vz.VZ_HabenMonat8)
					                        +(vz.VZ_SollMonat9 - vz.VZ_HabenMonat9)+(vz.VZ_SollMonat10 - vz.VZ_HabenMonat10)+(vz.VZ_SollMonat11 - vz.VZ_HabenMonat11)+(vz.VZ_SollMonat12 - vz.VZ_HabenMonat12)
					                        +(vz.VZ_SollAbschluss - vz.VZ_HabenAbschluss)) AS EndSaldo
				                        FROM dbo.Verkehrszahl vz INNER JOIN dbo.Stammkonto sk ON sk.Sk_Id = vz.Sk_Id	
				                        WHERE vz.flDevisenWaehr IS NULL AND vz.VZ_DEM_EUR = 1
				                        GROUP BY sk.WJ_Id, vz.Sk_Id, sk.Sk_Nr) AS SK_Saldo ON SK_Saldo.Sk_Id = sk.Sk_Id
	                        INNER JOIN dbo.Person_Wirtschaftsjahr wj ON wj.WJ_Id = sk.WJ_Id
	                        INNER JOIN dbo.Zeitraum zt ON zt.Zt_Id = wj.Zt_Id
	                        INNER JOIN dbo.tTempMandantenBrowser m ON m.idPerson = wj.PS_Id
                        WHERE m.dlNr = @PS_Nr
                        AND	  wj.dlWJTyp = 1  
                        AND   zt.Zt_Von = @WJVon 
                        AND   zt.Zt_Bis = @WJBis
                        AND   wj.WJ_Id = sk.WJ_Id
                        --AND (SK_Saldo.EBSaldo <> 0 OR SK_Saldo.EndSaldo <> 0 OR (SK_Saldo.JVZSoll - SK_Saldo.JVZHaben) <> 0)
                        ORDER BY 
                        m.dlNr, m.dbKanzlei, zt.Zt_Von, sk.Sk_Nr";

            var salden = new List<SaldoAkteDALTETEC>();
            try
            {
                using (var cn = new SqlConnection(_ConnectionString))
                {
                    cn.Open();
                    using (var cmd = new SqlCommand(sql, cn) { CommandType = CommandType.Text, CommandTimeout = _CommandTimeout })
                    {
                        // The dates are compared with =, so they must equal the stored period
                        // bounds exactly, time part included.
                        cmd.Parameters.Add("@PS_Nr", SqlDbType.Int).Value = mandantenr;
                        cmd.Parameters.Add("@WJVon", SqlDbType.DateTime).Value = wjvon;
                        cmd.Parameters.Add("@WJBis", SqlDbType.DateTime).Value = wjbis;
                        
                        using (var rd = cmd.ExecuteReader())
                        {
                            while (rd.Read())
                            {
                                int konto = rd.GetInt32(0);

                                // SQL falls back to the Rahmenkonto name. If both names are null,
                                // GetString throws and the catch returns the rows read so far.
                                var bezeichnung = rd.GetString(1);
                                // GetInt16 needs KtoArt to arrive as a smallint; the value is
                                // widened to int for the result.
                                int ktoart = rd.GetInt16(2);
                                // Amounts are rounded to two decimals in SQL and only then
                                // converted to double.
                                double ebsaldo = rd.GetSqlDecimal(3).ToDouble();
                                                              
                                double jvkzsoll = rd.GetSqlDecimal(4).ToDouble();
                                double jvkzhaben = rd.GetSqlDecimal(5).ToDouble();
                                double endsaldo = rd.GetSqlDecimal(6).ToDouble();

                                // The account number is stored as text, not as the int read above.
                                SaldoAkteDALTETEC saldo = new SaldoAkteDALTETEC { KTOART = ktoart, KONTO = konto.ToString(), BEZEICHNUNG = bezeichnung, EbSaldo = ebsaldo, JvkzSoll = jvkzsoll, JvkZHaben = jvkzhaben, EndSaldo = endsaldo };
                                salden.Add(saldo);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fehler beim Lesen der Salden"  + Environment.NewLine + Environment.NewLine + ex.Message, "Saldenabgleich", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            return salden;
        }

        public List<string> GetWJMandant(long mandantnr)
        {
            // Style 104 formats dates as dd.mm.yyyy, so each entry is two such dates joined by " -
            // ", newest year first. Only dlWJTyp = 1 years are listed, the same type GetSalden
            // requires.
            string sql = @"SELECT SUBSTRING(CONVERT(VARCHAR(10), zt.Zt_Von, 104),1,10) + ' - ' + SUBSTRING(CONVERT(VARCHAR(10), zt.Zt_bis, 104),1,10) AS Wirtschaftsjahr 
                            FROM dbo.Person_Wirtschaftsjahr wj 
                            INNER JOIN dbo.Zeitraum zt ON zt.Zt_Id = wj.Zt_Id
                            INNER JOIN dbo.tTempMandantenBrowser m ON m.idPerson = wj.PS_Id
                            WHERE m.dbKanzlei = 0
                            AND m.dlNr = @MandantNr
                            AND wj.dlWJTyp = 1
                            ORDER BY zt.Zt_Von desc";

            var wirtschaftsjahre = new List<string>();
            try
            {
                using (var cn = new SqlConnection(_ConnectionString))
                {
                    cn.Open();
                    using (var cmd = new SqlCommand(sql, cn) { CommandType = CommandType.Text, CommandTimeout = _CommandTimeout })
                    {
                        cmd.Parameters.Add("@MandantNr", SqlDbType.Int).Value = mandantnr;
                        using (var rd = cmd.ExecuteReader())
                        {
                            while (rd.Read())
                            {
                                var wj = rd.GetString(0);

                                wirtschaftsjahre.Add(wj);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fehler beim Lesen der Wirtschaftsjahre" + Environment.NewLine + Environment.NewLine + ex.Message, "Saldenabgleich", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            return wirtschaftsjahre;

        }

        public string GetProduktname()
        {
            // Maps the InfoSetupTyp setting to a product name, with one name shared by any value
            // not listed.
            string sql = @"SELECT 
	                        CASE Ein_String
		                    WHEN 1  THEN	'DALTETEC Rewe neo®'
		                    WHEN 2	THEN	'tse:nit'
		                    WHEN 4	THEN	'cs:Plus'
		                    ELSE			'ADDISON' 
	                        END		AS Produkt
                            FROM dbo.Einstellungen WHERE Ein_Schluessel = 'InfoSetupTyp'";
            try
            {
                using (var cn = new SqlConnection(_ConnectionString))
                {
                    cn.Open();
                    using (var cmd = new SqlCommand(sql, cn) { CommandType = CommandType.Text, CommandTimeout = _CommandTimeout })
                    {                        

                        using (var rd = cmd.ExecuteReader())
                        {
                            while (rd.Read())
                            {
                                // Only the first row is used; returning inside the using blocks
                                // still disposes the reader, command and connection.
                                return rd.GetString(0);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Fehler beim Lesen der Wirtschaftsjahre" + Environment.NewLine + Environment.NewLine + ex.Message, "Saldenabgleich", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            // Reached when no settings row exists or the query failed, giving a fixed fallback
            // name.
            return "Contoso";

        }


    }
}
