/*
 * Loads controlling master data from a wrapped object of a runtime type by calling its methods by
 * name through reflection, then turns each raw result into typed lists with
 * ControllingHelferSitzung. Every loader goes through Hole, which finds the method on the stored
 * type and hands the call to ControllingExportBruecke. After Dispose the wrapped object is gone,
 * so later loads pass null to the converters.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace TelroVo.DataCube.ZalvoVo.Controlling
{
    internal sealed class ControllingDatenDienst : IDisposable
    {
        private readonly Type _typ;
        private object _inneres;

        internal ControllingDatenDienst(object inneres, Type typ)
        {
            _inneres = inneres;
            _typ = typ;
        }

        internal List<ControllingKostkreisStamm> LadeKostkreise(ISet<int> indices = null)
        {
            // The set, even when null, becomes the only argument of the reflected call.
            return ControllingHelferSitzung.KostkreiseAus(Hole(
                "GetKostkreisMasterData", new object[] { indices }));
        }

        internal List<ControllingNummerStamm> LadeKostenstellen(ISet<int> kostkreisIndices = null)
        {
            return ControllingHelferSitzung.NummernAus(Hole(
                "GetKostenstellenMasterData", new object[] { kostkreisIndices }));
        }

        internal List<ControllingNummerStamm> LadeKostenarten(ISet<int> kostkreisIndices = null)
        {
            return ControllingHelferSitzung.NummernAus(Hole(
                "GetKostenartMasterData", new object[] { kostkreisIndices }));
        }

        internal List<ControllingAlternativplanStamm> LadeAlternativplaene()
        {
            // A null argument array suits reflected methods that take no parameters.
            return ControllingHelferSitzung.AlternativplaeneAus(Hole(
                "GetAlternativplanMasterData", null));
        }

        internal List<ControllingListenEintrag> LadeIpsListe()
        {
            return ControllingHelferSitzung.EintraegeAus(Hole("GetIpsListe", null));
        }

        private object Hole(string methode, object[] argumente)
        {
            if (_inneres == null)
            {
                return null;
            }
            // Type.GetMethod(string) gives null for an unknown public name and throws
            // AmbiguousMatchException for overloaded names.
            return ControllingExportBruecke.Aufrufen(_typ.GetMethod(methode), _inneres, argumente);
        }

        public void Dispose()
        {
            var datenbasis = _inneres as IDisposable;
            // Clearing the field before disposing makes a second Dispose call do nothing.
            _inneres = null;
            if (datenbasis != null)
            {
                datenbasis.Dispose();
            }
        }
    }
}
