/*
 * Writes one poKommunikation block per filled communication value of a Personenkonto, checked in
 * the order phone 1, phone 2, fax, e-mail, mobile and web address. Each block has its own start
 * and end tag around the number line. Inside it sits a poKommunikationTyp block two indent steps
 * deeper that carries a type code and a label.
 */
using System;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtapoKommunikation : MtaObjekt
    {
        private string psNummer = "";       // Telex/Telefax/Telefon
        private string psBemerkung = "";
        private string pbHauptflag = "";

        public MtapoKommunikation() : base("poKommunikation")
        {
            // leer
        }


        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaAusgabe, Personenkonto KuLie, int Einzug = 4, bool Komplett = false)
        {
            // The codes pair with the labels as passed here: "1" Telefon for both phone fields,
            // "2" Fax, "3" E-Mail, "6" Mobiltelefon and "7" Internetseite. An empty or null value
            // produces no block.
            if (!String.IsNullOrEmpty(KuLie.TELEFON1))
            {
                this.SchreibeMtaEineKommunikation(buildMtaAusgabe, KuLie.TELEFON1, "1", "Telefon", Einzug,false);
            }
            if (!String.IsNullOrEmpty(KuLie.TELEFON2))
            {
                this.SchreibeMtaEineKommunikation(buildMtaAusgabe, KuLie.TELEFON2, "1", "Telefon", Einzug, false);
            }
            if (!String.IsNullOrEmpty(KuLie.TELEFAX))
            {
                this.SchreibeMtaEineKommunikation(buildMtaAusgabe, KuLie.TELEFAX, "2", "Fax", Einzug,false);
            }
            if (!String.IsNullOrEmpty(KuLie.EMAIL))
            {
                this.SchreibeMtaEineKommunikation(buildMtaAusgabe, KuLie.EMAIL, "3", "E-Mail", Einzug,false);
            }
            if (!String.IsNullOrEmpty(KuLie.MOBIL))
            {
                this.SchreibeMtaEineKommunikation(buildMtaAusgabe, KuLie.MOBIL, "6", "Mobiltelefon", Einzug, false);
            }
            if (!String.IsNullOrEmpty(KuLie.WEBADRESSE))
            {
                this.SchreibeMtaEineKommunikation(buildMtaAusgabe, KuLie.WEBADRESSE, "7", "Internetseite", Einzug,false);
            }

        }
        private void SchreibeMtaEineKommunikation(BuildMtaBuchung buildMtaAusgabe,string KommNummer,string KommTyp, string KommBezeichnung, int Einzug = 4, bool Komplett = false)
        {

            // psNummer is state that each call overwrites, so every block formats the number of
            // the current call. psBemerkung and pbHauptflag are formatted with whatever this
            // instance holds.
            this.psNummer = Static.HochkommaEntfernen(KommNummer);


            string x = this.SammleInhalt(Einzug);


            if (x.Length > 0)
            {
                // Start tag, content with false, child, end tag: this order places the type block
                // inside the communication block.
                this.SchreibeMtaStartTag(buildMtaAusgabe, Einzug);

                this.SchreibeMta(buildMtaAusgabe, x, Einzug, false);

                var poKommunikationTyp = new MtapoKommunikationTyp();
                poKommunikationTyp.SchreibeMtaObjekt(buildMtaAusgabe, KommTyp, KommBezeichnung, Einzug + 2, true);

                this.SchreibeMtaEndTag(buildMtaAusgabe, Einzug);
            }


        }
        private string SammleInhalt(int Einzug)
        {
            string x = "";

            x += Static.AusgabeZeile(psNummer, "psNummer", Einzug, true, true);
            x += Static.AusgabeZeile(psBemerkung, "psBemerkung", Einzug, true, true);
            x += Static.AusgabeZeile(pbHauptflag, "pbHauptflag", Einzug, true, true);
            return x;
        }
    }
}
