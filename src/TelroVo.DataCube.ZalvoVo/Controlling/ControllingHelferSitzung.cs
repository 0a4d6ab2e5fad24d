/*
 * Wraps one instance of the external helper type, created by
 * ControllingExportBruecke.ErzeugeHelfer. Each load method looks up its method by name on the
 * stored type and calls it through ControllingExportBruecke.Aufrufen, so inner exceptions surface
 * unwrapped. The result is turned into local classes by the static converters, which all go
 * through Wandeln. After Dispose the instance reference is null, and every load method returns
 * empty results without calling out.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace TelroVo.DataCube.ZalvoVo.Controlling
{
    /// <summary>
    /// Huelle um RConnectControllingHelper. Der Helfertyp ist nur per Reflection bekannt –
    /// Konstruktion, Aufrufe und das Auslesen der Rueckgaben laufen darum ueber MemberInfo.
    /// </summary>
    internal sealed class ControllingHelferSitzung : IDisposable
    {
        private readonly Type _typ;
        private readonly Type _listType;
        /// <summary>
        /// Not readonly because Dispose clears it; null marks a disposed session.
        /// </summary>
        private object _inneres;

        internal ControllingHelferSitzung(object inneres, Type typ, Type listType)
        {
            _inneres = inneres;
            _typ = typ;
            _listType = listType;
        }

        /// <summary>
        /// Ruft LoadLists(listType, kostkreisIndex, false) auf und liest die fuenf Listen
        /// aus dem zurueckgegebenen Tupel.
        /// </summary>
        internal ControllingListen LadeListen(ControllingListenArt arten, int kostkreisIndex = 0)
        {
            ControllingListen ergebnis = new ControllingListen();
            // Returns the constructor's five empty lists rather than null.
            if (_inneres == null) return ergebnis;

            MethodInfo methode = _typ.GetMethod("LoadLists");
            // The arguments follow the checked three-parameter contract: the ListType value, the
            // Kostkreis index (0 by default) and false.
            object tupel = ControllingExportBruecke.Aufrufen(methode, _inneres,
                new object[] { ListenArtWert(arten), kostkreisIndex, false });
            if (tupel == null) return ergebnis;

            // Item1 to Item5 are read as public fields, which System.ValueTuple exposes. A missing
            // field yields null, and EintraegeAus turns null into an empty list.
            Type tupelTyp = tupel.GetType();
            ergebnis.Kostkreise = EintraegeAus(TupelFeld(tupelTyp, tupel, "Item1"));
            ergebnis.Wirtschaftsjahre = EintraegeAus(TupelFeld(tupelTyp, tupel, "Item2"));
            ergebnis.Alternativplaene = EintraegeAus(TupelFeld(tupelTyp, tupel, "Item3"));
            ergebnis.Kostenstellen = EintraegeAus(TupelFeld(tupelTyp, tupel, "Item4"));
            ergebnis.Zeilen = EintraegeAus(TupelFeld(tupelTyp, tupel, "Item5"));
            return ergebnis;
        }

        internal List<ControllingListenEintrag> LadeIpsListe()
        {
            if (_inneres == null) return new List<ControllingListenEintrag>();
            return EintraegeAus(ControllingExportBruecke.Aufrufen(
                _typ.GetMethod("GetIpsListe"), _inneres, null));
        }

        /// <summary>
        /// A null indices set is passed through unchanged as the single argument.
        /// </summary>
        internal List<ControllingKostkreisStamm> LadeKostkreisStamm(ISet<int> indices = null)
        {
            if (_inneres == null) return new List<ControllingKostkreisStamm>();
            object quelle = ControllingExportBruecke.Aufrufen(
                _typ.GetMethod("GetKostkreisMasterData"), _inneres, new object[] { indices });
            return KostkreiseAus(quelle);
        }

        internal List<ControllingAlternativplanStamm> LadeAlternativplanStamm()
        {
            if (_inneres == null) return new List<ControllingAlternativplanStamm>();
            object quelle = ControllingExportBruecke.Aufrufen(
                _typ.GetMethod("GetAlternativplanMasterData"), _inneres, null);
            return AlternativplaeneAus(quelle);
        }

        /// <summary>
        /// Translates the local flag enum into the external ListType by member name and ORs the
        /// numeric values. For example, if arten holds two flags whose same-named ListType members
        /// are 1 and 4, the result is the ListType value 5.
        /// </summary>
        private object ListenArtWert(ControllingListenArt arten)
        {
            long ergebnis = 0;
            foreach (ControllingListenArt flag in Enum.GetValues(
                typeof(ControllingListenArt)))
            {
                // A local member with the value 0 passes this test for every arten, so its name
                // must also exist in ListType.
                if ((arten & flag) != flag) continue;
                // Enum.Parse throws ArgumentException when ListType has no member of that name.
                ergebnis |= Convert.ToInt64(Enum.Parse(_listType, flag.ToString()));
            }
            // Boxing the value as ListType lets MethodInfo.Invoke accept it for the enum
            // parameter.
            return Enum.ToObject(_listType, ergebnis);
        }

        private static object TupelFeld(Type tupel, object ziel, string name)
        {
            FieldInfo feld = tupel.GetField(name);
            return feld == null ? null : feld.GetValue(ziel);
        }

        // ---- Listen des Helfers -> DataCube-Sammlungen -------------------

        internal static List<ControllingListenEintrag> EintraegeAus(object quelle)
        {
            // DbValue is read without type conversion, so its runtime type reaches
            // ControllingListenEintrag.DbWert unchanged.
            return ControllingExportBruecke.Wandeln<ControllingListenEintrag>(quelle,
                new string[] { "Display", "DbValue", "IsPlanJahr" },
                (eigenschaften, eintrag) => new ControllingListenEintrag
                {
                    Anzeige = ControllingExportBruecke.Wert<string>(eigenschaften[0], eintrag),
                    DbWert = eigenschaften[1] == null ? null : eigenschaften[1].GetValue(eintrag, null),
                    IstPlanjahr = ControllingExportBruecke.Wert<bool>(eigenschaften[2], eintrag),
                });
        }

        internal static List<ControllingKostkreisStamm> KostkreiseAus(object quelle)
        {
            return ControllingExportBruecke.Wandeln<ControllingKostkreisStamm>(quelle,
                new string[] { "Index", "Bezeichnung", "AbgerechnetMonat" },
                (eigenschaften, eintrag) => new ControllingKostkreisStamm
                {
                    Index = ControllingExportBruecke.Wert<int>(eigenschaften[0], eintrag),
                    Bezeichnung = ControllingExportBruecke.Wert<string>(eigenschaften[1], eintrag),
                    AbgerechnetMonat = ControllingExportBruecke.Wert<string>(eigenschaften[2], eintrag),
                });
        }

        /// <summary>
        /// Every entry must expose Nummer, Bezeichnung and Typ, or Wandeln throws.
        /// </summary>
        internal static List<ControllingNummerStamm> NummernAus(object quelle)
        {
            return ControllingExportBruecke.Wandeln<ControllingNummerStamm>(quelle,
                new string[] { "Nummer", "Bezeichnung", "Typ" },
                (eigenschaften, eintrag) => new ControllingNummerStamm
                {
                    Nummer = ControllingExportBruecke.Wert<int>(eigenschaften[0], eintrag),
                    Bezeichnung = ControllingExportBruecke.Wert<string>(eigenschaften[1], eintrag),
                    Typ = ControllingExportBruecke.Wert<string>(eigenschaften[2], eintrag),
                });
        }

        internal static List<ControllingAlternativplanStamm> AlternativplaeneAus(object quelle)
        {
            return ControllingExportBruecke.Wandeln<ControllingAlternativplanStamm>(quelle,
                new string[] { "Nummer", "Bezeichnung" },
                (eigenschaften, eintrag) => new ControllingAlternativplanStamm
                {
                    Nummer = ControllingExportBruecke.Wert<int>(eigenschaften[0], eintrag),
                    Bezeichnung = ControllingExportBruecke.Wert<string>(eigenschaften[1], eintrag),
                });
        }

        public void Dispose()
        {
            // The field is cleared before the inner Dispose runs, so the session counts as
            // disposed even if that call throws, and a second Dispose does nothing.
            IDisposable wegwerfbar = _inneres as IDisposable;
            _inneres = null;
            if (wegwerfbar != null) wegwerfbar.Dispose();
        }
    }
}
