/*
 * Parses one settings line of the form "client|account;account;..." into a client number and a
 * list of account numbers. Input without exactly one '|' leaves both properties null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    public class IndvADD2513575_Choice_CustomerSettings
    {
        public IndvADD2513575_Choice_CustomerSettings(string daten)
        {
            string[] werte = daten.Split('|');
            if (werte.Count() == 2)
            {
                // An empty client part yields an empty Mandant.
                if (werte[0] != "")
                {
                    Mandant = werte[0];
                }
                else
                {
                    Mandant = "";
                }
                // Account entries are trimmed, so "1200; 1300" yields "1300", which matches the
                // account number.
                Konten = werte[1].Split(';').Select(k => k.Trim()).ToList();
            }
        }
        public string Mandant { get; set; }
        public List<string> Konten { get; set; }
    }
}
