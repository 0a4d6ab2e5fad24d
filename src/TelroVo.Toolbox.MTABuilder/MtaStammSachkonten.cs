/*
 * Writes the [Stammkonten] block. GetMtaStammkonten takes the fiscal-year start year from WjBegin,
 * writes the header through SchreibeMtaObjekt, then one MtaStammSachkonto block per account in
 * list order, and writes the closing [END] itself.
 */
using System;
using System.Collections.Generic;
using TelroVo.Toolbox.Common.Parameter;
using TelroVo.Toolbox.MTABuilder.Daten;
namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaStammSachkonten
    {
        public string psWjBeginn = "";

        public string AddSubObjekt_StammSachkonten { 
            set
            { 
                if(value.Length > 0)
                {
                    if (SubObjekt_StammSachkonten.Length > 0)
                    {
                        SubObjekt_StammSachkonten += "\r\n" + value;
                    }
                    else
                    {
                        SubObjekt_StammSachkonten = value;
                    }
                }
            } 
            get { return SubObjekt_StammSachkonten; } 
        }
        private string SubObjekt_StammSachkonten = "";

        /// <summary>
        /// Writes only the header tag and its field lines; the closing [END] comes from
        /// GetMtaStammkonten after the account blocks.
        /// </summary>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaBuchung, int Einzug = 4)
        {
            string Erg = "";
            if (psWjBeginn.Length > 0)
            {
                Erg += Static.AusgabeZeile(psWjBeginn, "psWjBeginn", Einzug, true, true);
            }

            // pbAutoStammkonten is written as "True" on every call.
            Erg += Static.AusgabeZeile("True", "pbAutoStammkonten", Einzug, true, true);
            
            if (SubObjekt_StammSachkonten.Length > 0)
            {
                Erg += "\r\n" + SubObjekt_StammSachkonten;
            }

            if (Erg.Length > 0) Erg = Static.Einzug(Einzug) + "[Stammkonten]" + Erg;

            buildMtaBuchung.SchreibeMtaDatei(Erg);
        }


        public void GetMtaStammkonten(BuildMtaBuchung buildMtaBuchung, List<Sachkonto> ListStammSachkonten, string WjBegin, int Einzug)
        {
            // Takes the year from either layout: "2023.01.01" has a dot at index 4 and yields its
            // first four characters, while "01.01.2023" does not and yields the four characters
            // from index 6. In that second case WjBegin must be at least 10 characters long.
            if(String.Equals(WjBegin.Substring(4, 1), "."))
            {
                psWjBeginn = WjBegin.Substring(0, 4);
            }
            else
            {
                psWjBeginn = WjBegin.Substring(6, 4);
            }

            // An empty list writes nothing, not even the header.
            if (ListStammSachkonten.Count > 0)
            {
                SchreibeMtaObjekt(buildMtaBuchung, Einzug);

                foreach (Sachkonto sachkonto in ListStammSachkonten)
                {
                    MtaStammSachkonto stammSachkonto = new MtaStammSachkonto();
                    buildMtaBuchung.SchreibeMtaDatei(stammSachkonto.GetMtaStammkonto(sachkonto, Einzug + 2));
                }
                buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
            }
        }
    }
}
