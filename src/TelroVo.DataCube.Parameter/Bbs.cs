/*
 * Holds a SQL Server target (server, database, login) with creation and change timestamps, plus
 * one boolean switch per export area. The switches from AusgeziffertePostenDebitoren through
 * Zahlungskonditionen start as true, while TaxElster, LohnBewegungen, LohnKonten and WkBBS start
 * as false, so a new instance has those four areas off until they are set. The class holds data
 * only.
 */
using System;

namespace TelroVo.DataCube.Parameter
{
    public class Bbs
    {
        public string Id { get; set; }
        public string Sql_Server { get; set; }
        public string Sql_Database { get; set; }
        /// <summary>
        /// Sql_Login starts as an empty string, not null, so Sql_User returns empty for a new
        /// instance; Sql_Server and Sql_Database start as null.
        /// </summary>
        public string Sql_Login { get; set; } = string.Empty;
        public DateTime ErstelltAm { get; set; }
        public DateTime GeaendertAm { get; set; }
        /// <summary>
        /// Sql_User is read-only and has no field of its own; setting Sql_Login is the only way to
        /// change it.
        /// </summary>
        public string Sql_User => Sql_Login;


        public bool AusgeziffertePostenDebitoren { get; set; } = true;
        public bool AusgeziffertePostenKreditoren { get; set; } = true;
        public bool BilanzGuv { get; set; } = true;
        public bool FreieFelderMandant { get; set; } = true;
        public bool FreieFelderStamm { get; set; } = true;
        public bool KanzLeistungen { get; set; } = true;
        public bool KanzMitarbeiter { get; set; } = true;
        public bool KanzRechnungsausgangsbuch { get; set; } = true;
        public bool KanzRechnungspositionen { get; set; } = true;
        public bool KanzVorgaenge { get; set; } = true;
        public bool KontenblattDebitoren { get; set; } = true;
        public bool KontenblattKreditoren { get; set; } = true;
        public bool KontenblattSachkonten { get; set; } = true;
        public bool Kost1Bewegung { get; set; } = true;
        public bool Kost1Plan { get; set; } = true;
        public bool Kost2Bewegung { get; set; } = true;
        public bool Kost2Plan { get; set; } = true;
        public bool LohnKrankenkassen { get; set; } = true;
        public bool LohnLohnarten { get; set; } = true;
        public bool LohnStatus { get; set; } = true;
        public bool OffenePostenDebitoren{ get; set; } = true;
        public bool OffenePostenKreditoren { get; set; } = true;
        public bool Protocol { get; set; } = true;
        public bool SaldenDebitoren { get; set; } = true;
        public bool SaldenKreditoren { get; set; } = true;
        public bool SaldenSachkonten { get; set; } = true;
        public bool StammDebitoren { get; set; } = true;
        public bool StammKost1 { get; set; } = true;
        public bool StammKost2 { get; set; } = true;
        public bool StammKreditoren { get; set; } = true;
        public bool StammMandant { get; set; } = true;
        public bool StammPersonal { get; set; } = true;
        public bool StammSachkonten { get; set; } = true;
        public bool StammUnterkonten { get; set; } = true;
        public bool SteuerSL { get; set; } = true;
        public bool Wirtschaftsjahre { get; set; } = true;
        public bool WkDatenbank { get; set; } = true;
        public bool Zahlungskonditionen { get; set; } = true;
        /// <summary>
        /// srvrolemember is a string with no initializer, so it stays null until assigned; it sits
        /// among the flags without being one.
        /// </summary>
        public string srvrolemember { get; set; }
        public bool TaxElster { get; set; }
        public bool LohnBewegungen{ get; set; }
        public bool LohnKonten { get; set; }
        public bool WkBBS { get; set; }
    }
}
