/*
 * Writes the bank details of a customer or supplier as [poBankKonto] blocks, one for each of the
 * three bank slots whose account number is filled. For each slot, SchreibeMtaEinKonto resets the
 * fields and copies the cleaned values in. If that yields content, it writes the start tag, its
 * own lines, a nested poBank block with the bank identifiers, a nested country block for the
 * differing holder, and the end tag. Tags and lines go through the MtaObjekt base class into the
 * shared BuildMtaBuchung output.
 */
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoBankKonto : MtaObjekt
    {
        /// <summary>
        /// Only the account number, IBAN and the differing holder's name and address are filled
        /// from input; the other fields stay empty after each reset.
        /// </summary>
        string psKontonummer = "";
        string psIBAN = "";
        string psAnsprechpartnerVorname = "";
        string psAnsprechpartner = "";
        string psTelefonnummer = "";
        string pbVorzugKz = "";
        string plTextSchluessel = "";
        string psAbwKtoInhaber = "";
        string psAbwKtoInhAdrBemerkung = "";
        string psAbwKtoInhAdrStrasse = "";
        string psAbwKtoInhAdrPLZ = "";
        string psAbwKtoInhAdrOrt = "";

        public MtapoBankKonto()
            : base("poBankKonto")
        { }

        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto KuLie, int Einzug = 6, bool Komplett = false)
        {
            // Slots are checked independently, so an empty first slot does not stop the second or
            // third from being written, and output follows slot order.
            if (!string.IsNullOrEmpty(KuLie.BANKKONTO1))
            {
                SchreibeMtaEinKonto(buildMtaAusgabe, KuLie.BANKKONTO1, KuLie.IBAN1, KuLie.ABWIN1, KuLie.ABWKTOINH_STRASSE_1, KuLie.ABWKTOINH_PLZ_1, KuLie.ABWKTOINH_ORT_1,
                                    KuLie.BLZ1, KuLie.SWIFT1, KuLie.BANKNAME1, KuLie.ABWKTOINH_LAND_1,  Einzug, false);
            }
            if (!string.IsNullOrEmpty(KuLie.BANKKONTO2))
            {
                SchreibeMtaEinKonto(buildMtaAusgabe, KuLie.BANKKONTO2, KuLie.IBAN2, KuLie.ABWIN2, KuLie.ABWKTOINH_STRASSE_2, KuLie.ABWKTOINH_PLZ_2, KuLie.ABWKTOINH_ORT_2,
                                    KuLie.BLZ2, KuLie.SWIFT2, KuLie.BANKNAME2, KuLie.ABWKTOINH_LAND_2, Einzug, false);
            }
            if (!string.IsNullOrEmpty(KuLie.BANKKONTO3))
            {
                SchreibeMtaEinKonto(buildMtaAusgabe, KuLie.BANKKONTO3, KuLie.IBAN3, KuLie.ABWIN3, KuLie.ABWKTOINH_STRASSE_3, KuLie.ABWKTOINH_PLZ_3, KuLie.ABWKTOINH_ORT_3,
                                    KuLie.BLZ3, KuLie.SWIFT3, KuLie.BANKNAME3, KuLie.ABWKTOINH_LAND_3, Einzug, false);
            }
        }

        public void SchreibeMtaEinKonto(BuildMtaBuchung buildMtaAusgabe,
                                        string Bankkonto,
                                        string Iban,
                                        string AbwInhaber,
                                        string AbwInhStrasse,
                                        string AbwInhPlz,
                                        string AbwInhOrt,
                                        string Blz, 
                                        string Swift, 
                                        string Bankname,
                                        string AbwInhLand,
                                        int Einzug = 6, 
                                        bool Komplett = false)
        {
            // The same instance serves all three slots, so the reset keeps values of an earlier
            // slot from leaking into the next one.
            Initialisieren();

            psKontonummer = Static.HochkommaEntfernen(Bankkonto);
            psIBAN = Static.HochkommaEntfernen(Iban);
            psAbwKtoInhaber = Static.HochkommaEntfernen(AbwInhaber);
            psAbwKtoInhAdrStrasse = Static.HochkommaEntfernen(AbwInhStrasse);
            psAbwKtoInhAdrPLZ = Static.HochkommaEntfernen(AbwInhPlz);
            psAbwKtoInhAdrOrt = Static.HochkommaEntfernen(AbwInhOrt);

            // When none of the own fields produce content, nothing is written at all, not even the
            // nested bank or country blocks, even if bank code or country are filled.
            var sammle = SammleInhalt(Einzug);
            if (sammle.Length> 0)
            {
                SchreibeMtaStartTag(buildMtaAusgabe, Einzug);
                SchreibeMta(buildMtaAusgabe, sammle, Einzug, false);

                MtapoBank mtapoBank = new MtapoBank();
                // Nested blocks are indented two steps deeper and are written after the own lines
                // but before the end tag.
                mtapoBank.SchreibeMtaObjekt(buildMtaAusgabe, Blz, Swift, Bankname, Einzug + 2, true);

                //          [poAbwKtoInhAdrLand]
                MtapoAbwKtoInhAdrLand mtapoAbwKtoInhAdrLand = new MtapoAbwKtoInhAdrLand();
                mtapoAbwKtoInhAdrLand.SchreibeMtaObjekt(buildMtaAusgabe, AbwInhLand, Einzug + 2, true);



                SchreibeMtaEndTag(buildMtaAusgabe, Einzug);
            }
        }


        void Initialisieren()
        {
            psKontonummer = "";
            psIBAN = "";
            psAnsprechpartnerVorname = "";
            psAnsprechpartner = "";
            psTelefonnummer = "";
            pbVorzugKz = "";
            plTextSchluessel = "";
            psAbwKtoInhaber = "";
            psAbwKtoInhAdrBemerkung = "";
            psAbwKtoInhAdrStrasse = "";
            psAbwKtoInhAdrPLZ = "";
            psAbwKtoInhAdrOrt = "";
        }
        /// <summary>
        /// Builds the field lines in a fixed order; plTextSchluessel is the only one passed false
        /// as the fourth argument of AusgabeZeile.
        /// </summary>
        string SammleInhalt(int Einzug)
        {
            string p = "";
            p += Static.AusgabeZeile(psKontonummer, "psKontonummer", Einzug, true, true);
            p += Static.AusgabeZeile(psIBAN, "psIBAN", Einzug, true, true);
            p += Static.AusgabeZeile(psAnsprechpartnerVorname, "psAnsprechpartnerVorname", Einzug, true, true);
            p += Static.AusgabeZeile(psAnsprechpartner, "psAnsprechpartner", Einzug, true, true);
            p += Static.AusgabeZeile(psTelefonnummer, "psTelefonnummer", Einzug, true, true);
            p += Static.AusgabeZeile(pbVorzugKz, "pbVorzugKz", Einzug, true, true);
            p += Static.AusgabeZeile(plTextSchluessel, "plTextSchluessel", Einzug, false, true);
            p += Static.AusgabeZeile(psAbwKtoInhaber, "psAbwKtoInhaber", Einzug, true, true);
            p += Static.AusgabeZeile(psAbwKtoInhAdrBemerkung, "psAbwKtoInhAdrBemerkung", Einzug, true, true);
            p += Static.AusgabeZeile(psAbwKtoInhAdrStrasse, "psAbwKtoInhAdrStrasse", Einzug, true, true);
            p += Static.AusgabeZeile(psAbwKtoInhAdrPLZ, "psAbwKtoInhAdrPLZ", Einzug, true, true);
            p += Static.AusgabeZeile(psAbwKtoInhAdrOrt, "psAbwKtoInhAdrOrt", Einzug, true, true);
            return p;
        }
    }
}
