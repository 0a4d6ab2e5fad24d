/*
 * Maps a target-software name, compared case-insensitively, to a new export writer: "addison" or
 * "akte". Any other name yields null.
 */
using System;



namespace TelroVo.Toolbox.Common.Ausgabe
{
    public class Factory
    {

        public static IAusgabe GetAusgabe(string zalvovo)
        {

            // je nach Zielsoftware entsprechendes Ausgabemodul laden
            switch (zalvovo.ToLower())
            {
                case "addison":
                    return new Addison();
                case "akte":
                    return new Akte();
             }

            return null;
        }

    }

}
