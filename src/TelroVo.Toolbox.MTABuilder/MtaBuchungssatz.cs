/*
 * Writes [Buchungssatz] blocks straight into an open BuildMtaBuchung output, with one overload per
 * record kind: a full ledger booking, an open-item booking, and a plain amount record that splits
 * Soll and Haben. Each overload writes the opening tag, then the sub-blocks from MtaGrundangaben
 * and the other builders two indentation steps deeper, then the closing [END] line. StarteMtaDatei
 * must therefore already have succeeded on the passed object. Sub-builders that return an empty
 * string add no line, because the writer skips empty content.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using static TelroVo.Toolbox.MTABuilder.BuildMTA;
using TelroVo.Toolbox.Common.Parameter;
using static TelroVo.Toolbox.MTABuilder.Static;

namespace TelroVo.Toolbox.MTABuilder
{
    public class MtaBuchungssatz
    {
        /// <summary>
        /// Schreibt MtaObjekt Buchungssatz
        /// </summary>
        /// <param name="buildMtaBuchung"></param>
        /// <param name="Einzug"></param>
        public void SchreibeMtaObjekt(BuildMtaBuchung buildMtaBuchung, int Einzug = 4)
        {
            // Writes only the opening tag; every caller must follow it with the matching [END]
            // line at the same indentation.
            buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[Buchungssatz]");

        }

        /// <summary>
        /// Buchungssatz für Fibu-Buchung (Diese Hülle ist für die Übergabe der einzelnen Objekte verantwortlich)
        /// </summary>
        /// <param name="buildMtaBuchung">Muss Initialisiert sein</param>
        /// <param name="Einzelbuchung">Buchungssatz - Daten</param>
        /// <param name="Einzug">Voreinstellung 4</param>
        /// <returns></returns>
        public void GetMtaBuchungssatz(BuildMtaBuchung buildMtaBuchung, Buchung Einzelbuchung, List<Sachkonto> ListeSachkonto, string KennerTeilbuchung, int LfdNrTeilbuchung, int DokSBA, int Einzug)
        {
            MtaGrundangaben mtaGrundangaben = new MtaGrundangaben();
            MtaKostenrechnung mtaKostenrechnung = new MtaKostenrechnung();
            MtaBelege mtaBelege = new MtaBelege();

            SchreibeMtaObjekt(buildMtaBuchung,Einzug);
            // The Bk redirection, account list and provider name are read from buildMtaBuchung, so
            // they must be set on it before records are written.
            buildMtaBuchung.SchreibeMtaDatei(mtaGrundangaben.GetMtaGrundangaben(Einzelbuchung, buildMtaBuchung.BkUmleitung, ListeSachkonto, KennerTeilbuchung, LfdNrTeilbuchung, Einzug + 2, buildMtaBuchung.Faktoren.ProviderName));
            buildMtaBuchung.SchreibeMtaDatei(mtaKostenrechnung.GetMtaKostenrechnung(Einzelbuchung, buildMtaBuchung.KkUmleiten, Einzug + 2));
            // Order matters for the file layout: basic data first, then cost accounting, then
            // documents, all before the closing tag.
            buildMtaBuchung.SchreibeMtaDatei(mtaBelege.GetMtaBelege(Einzelbuchung, DokSBA, Einzug + 2));
            buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
        }

        /// <summary>
        /// Buchungssatz für OP-Buchung
        /// </summary>
        /// <param name="buildMtaBuchung">Muss Initialisiert sein</param>
        /// <param name="EinzelOpBuchung">Buchungssatz - Daten</param>
        /// <param name="Einzug">Voreinstellung 4</param>
        /// <returns></returns>
        public void GetMtaBuchungssatz(BuildMtaBuchung buildMtaBuchung, OffenerPosten EinzelOpBuchung, int Einzug)
        {
            MtaGrundangaben mtaGrundangaben = new MtaGrundangaben();
            MtaOffenerPosten mtaOffenerPosten = new MtaOffenerPosten();

            SchreibeMtaObjekt(buildMtaBuchung,Einzug);
            buildMtaBuchung.SchreibeMtaDatei(mtaGrundangaben.GetMtaGrundangaben(EinzelOpBuchung, Einzug + 2));
            buildMtaBuchung.SchreibeMtaDatei(mtaOffenerPosten.GetMtaOffenerPosten(EinzelOpBuchung, Einzug + 2));
            buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
        }

        public void GetMtaBuchungssatz(BuildMtaBuchung buildMtaBuchung, MtaGrundangaben.EbTyp ebTyp, double BetragSoll, double BetragHaben, string DatumBeleg, string Konto, string Bezeichung, string Buchungskreis, string KennerTeilbuchung, int Einzug)
        {
            // The booking circle is redirected once up front, so both records below carry the same
            // replaced value.
            Buchungskreis = buildMtaBuchung.BkUmleitung.ErsetzeBk(Buchungskreis);

            // Each nonzero side becomes its own record with the same type, date, account, text and
            // circle; only the amount differs. For example, Soll 100 and Haben 0 write one block,
            // both zero write nothing, and both nonzero write two.
            if (BetragSoll != 0.0)
            {
                MtaGrundangaben mtaGrundangaben = new MtaGrundangaben();
                SchreibeMtaObjekt(buildMtaBuchung,Einzug);
                buildMtaBuchung.SchreibeMtaDatei(mtaGrundangaben.GetMtaGrundangaben(ebTyp, BetragSoll, DatumBeleg, Konto, Bezeichung, Buchungskreis, KennerTeilbuchung, Einzug + 2));
                buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
            }

            if (BetragHaben != 0.0)
            {
                MtaGrundangaben mtaGrundangaben = new MtaGrundangaben();
                SchreibeMtaObjekt(buildMtaBuchung,Einzug);
                buildMtaBuchung.SchreibeMtaDatei(mtaGrundangaben.GetMtaGrundangaben(ebTyp, BetragHaben, DatumBeleg, Konto, Bezeichung, Buchungskreis, KennerTeilbuchung, Einzug + 2));
                buildMtaBuchung.SchreibeMtaDatei(Static.Einzug(Einzug) + "[END]");
            }
        }
    }
}
