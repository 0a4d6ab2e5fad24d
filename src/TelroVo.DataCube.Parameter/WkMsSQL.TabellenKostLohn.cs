/*
 * Builds SQL Server CREATE TABLE statements for cost-accounting booking and plan tables and for
 * payroll tables. Each private method starts a new StringBuilder, appends the table name and one
 * column definition per call, and returns the builder without running it, so the caller must
 * execute the text. Kost1Plan, Kost2Bewegung, Kost2Plan and LohnBewegungen declare foreign keys to
 * StammKost1, StammKost2 or StammPersonal, so those tables must be created first.
 * LohnKrankenkassen and LohnLohnarten have no foreign key and carry their own primary keys.
 */
using System;
using System.Data.SqlClient;
using System.Text;
namespace TelroVo.DataCube.Parameter
{
    public partial class WkMsSQL
    {
        #region "MsSQL - Create Table"

        /// <summary>
        /// Returns the DDL for Kost2Bewegung, the booking-level table with document date, document
        /// numbers, account and posting text per row. Every KostId must already exist in StammKost2
        /// or the insert fails.
        /// </summary>
        private StringBuilder Create_Table_Kost2_Bewegung()
        {
            // A fresh builder per call keeps repeated calls from concatenating two statements into
            // one batch.
            StringBuilder sb = new StringBuilder();

            // Fragments are joined with no separator, so every fragment except the last must end
            // in a comma. SQL Server accepts a comma with no following space, which is why some
            // fragments have a trailing space and others do not.
            sb.Append("CREATE TABLE Kost2Bewegung (");
            sb.Append("OrgId VARCHAR(100) NOT NULL, ");
            sb.Append("OrgIdName VARCHAR(100) NOT NULL,");
            sb.Append("MandantId VARCHAR(100) NOT NULL,");
            sb.Append("KostId VARCHAR(100) NOT NULL,");
            sb.Append("Mandant BIGINT NOT NULL,");
            sb.Append("Exportdatum DATETIME,");
            sb.Append("KstNr BIGINT,");
            sb.Append("Bezeichnung VARCHAR(255),");
            sb.Append("KstNr_Bezeichnung VARCHAR(255),");
            sb.Append("Kostenart BIGINT,");
            sb.Append("KostenartBezeichnung VARCHAR(255),");
            sb.Append("PeriodeDatum DATE,");
            sb.Append("PeriodeDatum_Jahr BIGINT,");
            sb.Append("PeriodeDatum_Periode BIGINT,");
            sb.Append("BELEGDATUM DATE,");
            sb.Append("FkBELEGDATUM DATE,");
            sb.Append("BELEGDATUM_Jahr BIGINT,");
            sb.Append("BELEGDATUM_Monat BIGINT,");
            sb.Append("BELEGDATUM_Tag BIGINT,");
            sb.Append("BELEGNR VARCHAR(255),");
            sb.Append("BELEGNR2 VARCHAR(255),");
            sb.Append("Konto BIGINT,");
            sb.Append("KontoBezeichnung VARCHAR(255),");
            sb.Append("KontoKlasse BIGINT,");
            sb.Append("BUCHUNGSTEXT VARCHAR(1020),");
            sb.Append("BETRAG FLOAT,");
            sb.Append("BETRAG_Soll FLOAT,");
            sb.Append("BETRAG_Haben FLOAT,");
            sb.Append("BETRAG_VzTausch FLOAT,");
            sb.Append("BETRAG_ABS FLOAT,");
            sb.Append("Vorzeichen VARCHAR(2),");
            // WjId is NOT NULL like the identifying columns at the top, so a row cannot be
            // inserted without it.
            sb.Append("WjId VARCHAR(100) NOT NULL,");
            sb.Append("Wirtschaftsjahr VARCHAR(255),");
            // The closing "))" ends both the REFERENCES column list and the CREATE TABLE column
            // list. Any column appended after this fragment lands outside the statement. SQL
            // Server also requires StammKost2.KostId to carry a primary key or unique constraint
            // for this reference to be accepted.
            sb.Append("CONSTRAINT FK_Kost2Bewegung_KostId FOREIGN KEY ([KostId]) REFERENCES StammKost2([KostId]))");

            // The builder is returned rather than a string, so the caller can still append to it
            // before converting.
            return sb;
        }
        /// <summary>
        /// Returns the DDL for Kost1Plan, which holds actual and plan amounts side by side per
        /// period. Each has its own Soll, Haben, VzTausch and ABS split and a sign column, instead
        /// of the single BETRAG set used in Kost2Bewegung.
        /// </summary>
        private StringBuilder Create_Table_Kost1_Plan()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("CREATE TABLE Kost1Plan (");
            sb.Append("OrgId VARCHAR(100) NOT NULL, ");
            sb.Append("OrgIdName VARCHAR(100) NOT NULL,");
            sb.Append("MandantId VARCHAR(100) NOT NULL,");
            sb.Append("KostId VARCHAR(100) NOT NULL,");
            sb.Append("Mandant BIGINT NOT NULL,");
            sb.Append("Exportdatum DATETIME,");
            sb.Append("KstNr BIGINT,");
            sb.Append("Bezeichnung VARCHAR(255),");
            sb.Append("KstNr_Bezeichnung VARCHAR(255),");
            sb.Append("Kostenart BIGINT,");
            sb.Append("KostenartBezeichnung VARCHAR(255),");
            sb.Append("PeriodeDatum DATE,");
            sb.Append("PeriodeDatum_Jahr BIGINT,");
            sb.Append("PeriodeDatum_Periode BIGINT,");
            sb.Append("BETRAG_Ist FLOAT,");
            sb.Append("BETRAG_Ist_Soll FLOAT,");
            sb.Append("BETRAG_Ist_Haben FLOAT,");
            sb.Append("BETRAG_Ist_VzTausch FLOAT,");
            sb.Append("BETRAG_Ist_ABS FLOAT,");
            sb.Append("Vorzeichen_Ist VARCHAR(2),");
            sb.Append("BETRAG_Plan FLOAT,");
            sb.Append("BETRAG_Plan_Soll FLOAT,");
            sb.Append("BETRAG_Plan_Haben FLOAT,");
            sb.Append("BETRAG_Plan_VzTausch FLOAT,");
            sb.Append("BETRAG_Plan_ABS FLOAT,");
            sb.Append("Vorzeichen_Plan VARCHAR(2),");
            sb.Append("WjId VARCHAR(100) NOT NULL,");
            sb.Append("Wirtschaftsjahr VARCHAR(255),");
            // References StammKost1, not StammKost2, so Kost1 plan rows must point at Kost1 master
            // rows. Constraint names must be unique within the schema, which is why the table name
            // is part of the name.
            sb.Append("CONSTRAINT FK_Kost1Plan_KostId FOREIGN KEY ([KostId]) REFERENCES StammKost1([KostId]))");

            return sb;
        }
        /// <summary>
        /// Returns the DDL for Kost2Plan. Its column list matches Kost1Plan exactly; only the table
        /// name, the constraint name and the referenced master table differ.
        /// </summary>
        private StringBuilder Create_Table_Kost2_Plan()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("CREATE TABLE Kost2Plan (");
            sb.Append("OrgId VARCHAR(100) NOT NULL, ");
            sb.Append("OrgIdName VARCHAR(100) NOT NULL,");
            sb.Append("MandantId VARCHAR(100) NOT NULL,");
            sb.Append("KostId VARCHAR(100) NOT NULL,");
            sb.Append("Mandant BIGINT NOT NULL,");
            sb.Append("Exportdatum DATETIME,");
            sb.Append("KstNr BIGINT,");
            sb.Append("Bezeichnung VARCHAR(255),");
            sb.Append("KstNr_Bezeichnung VARCHAR(255),");
            sb.Append("Kostenart BIGINT,");
            sb.Append("KostenartBezeichnung VARCHAR(255),");
            sb.Append("PeriodeDatum DATE,");
            sb.Append("PeriodeDatum_Jahr BIGINT,");
            sb.Append("PeriodeDatum_Periode BIGINT,");
            sb.Append("BETRAG_Ist FLOAT,");
            sb.Append("BETRAG_Ist_Soll FLOAT,");
            sb.Append("BETRAG_Ist_Haben FLOAT,");
            sb.Append("BETRAG_Ist_VzTausch FLOAT,");
            sb.Append("BETRAG_Ist_ABS FLOAT,");
            sb.Append("Vorzeichen_Ist VARCHAR(2),");
            sb.Append("BETRAG_Plan FLOAT,");
            sb.Append("BETRAG_Plan_Soll FLOAT,");
            sb.Append("BETRAG_Plan_Haben FLOAT,");
            sb.Append("BETRAG_Plan_VzTausch FLOAT,");
            sb.Append("BETRAG_Plan_ABS FLOAT,");
            sb.Append("Vorzeichen_Plan VARCHAR(2),");
            sb.Append("WjId VARCHAR(100) NOT NULL,");
            sb.Append("Wirtschaftsjahr VARCHAR(255),");
            // A change to the Ist/Plan column set here usually has to be mirrored in
            // Create_Table_Kost1_Plan to keep both plan tables alike.
            sb.Append("CONSTRAINT FK_Kost2Plan_KostId FOREIGN KEY ([KostId]) REFERENCES StammKost2([KostId]))");

            return sb;
        }

        /// <summary>
        /// Returns the DDL for LohnKrankenkassen, the health insurance fund master table with
        /// address and bank details. It has no foreign key, so it can be created in any order
        /// relative to the other tables.
        /// </summary>
        private StringBuilder Create_Table_Lohn_Krankenkassen()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("CREATE TABLE LohnKrankenkassen (");
            sb.Append("OrgId VARCHAR(100) NOT NULL,");
            sb.Append("OrgIdName VARCHAR(100) NOT NULL,");
            sb.Append("ID_KK VARCHAR(100) NOT NULL,");
            sb.Append("Betriebsnummer VARCHAR(100) NOT NULL,");
            sb.Append("Exportdatum DATETIME,");
            sb.Append("Bezeichnung VARCHAR(255),");
            sb.Append("Name1 VARCHAR(255),");
            sb.Append("Name2 VARCHAR(255),");
            // Nr_Bezeichnung is an ordinary nullable text column. Nothing in this statement
            // derives it from Bezeichnung or the other columns.
            sb.Append("Nr_Bezeichnung VARCHAR(255), ");
            sb.Append("GueltigBis DATE,");
            sb.Append("GueltigBis_Jahr BIGINT,");
            sb.Append("NachfolgeBetrNr VARCHAR(255),");
            sb.Append("Strasse VARCHAR(255),");
            sb.Append("Ort VARCHAR(255),");
            sb.Append("Plz VARCHAR(255),");
            sb.Append("PlzPostfach VARCHAR(255),");
            sb.Append("Postfach VARCHAR(255),");
            sb.Append("Bankname VARCHAR(255),");
            sb.Append("SWIFTBIC VARCHAR(255),");
            sb.Append("IBAN VARCHAR(255),");
            sb.Append("AnnahmestelleBNR VARCHAR(255),");
            sb.Append("AnnahmestelleBezeichnung VARCHAR(255),");
            sb.Append("IsVersorgungswerk VARCHAR(255),");
            // The primary key on ID_KK makes a second row with the same ID_KK fail on insert.
            // Betriebsnummer is NOT NULL but not unique, so duplicate Betriebsnummer values are
            // accepted.
            sb.Append("CONSTRAINT [PK_KK_ID] PRIMARY KEY ([ID_KK]))");

            return sb;
        }
        /// <summary>
        /// Returns the DDL for LohnLohnarten, the wage type master table. The Abruf* columns are
        /// BIGINT rather than BIT, so any integer value fits, not just 0 or 1.
        /// </summary>
        private StringBuilder Create_Table_Lohn_Lohnarten()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("CREATE TABLE LohnLohnarten (");
            sb.Append("OrgId VARCHAR(100) NOT NULL, ");
            sb.Append("OrgIdName VARCHAR(100) NOT NULL, ");
            sb.Append("Exportdatum DATETIME, ");
            // ID is the only column in the primary key. Two wage types with the same Nummer but
            // different ID are both accepted.
            sb.Append("ID VARCHAR(100) NOT NULL, ");
            sb.Append("PlanLoA BIGINT, ");
            sb.Append("Nummer BIGINT, ");
            sb.Append("Bezeichnung VARCHAR(255), ");
            sb.Append("Nr_Bezeichnung VARCHAR(255), ");
            sb.Append("Kostenart BIGINT, ");
            sb.Append("Sachkonto BIGINT, ");
            sb.Append("AbrufBetrag BIGINT, ");
            sb.Append("AbrufKostenart BIGINT, ");
            sb.Append("AbrufKostenstelle BIGINT, ");
            sb.Append("AbrufKostentraeger BIGINT, ");
            sb.Append("AbrufLohnsatz BIGINT, ");
            sb.Append("AbrufProzent BIGINT, ");
            sb.Append("AbrufStunden BIGINT, ");
            sb.Append("AbrufTage BIGINT, ");
            // The bracketed constraint name follows the same quoting style as PK_KK_ID, and must
            // differ from it because constraint names share one namespace per schema.
            sb.Append("CONSTRAINT [PK_LoA_ID] PRIMARY KEY ([ID]))");

            return sb;
        }
        /// <summary>
        /// Returns the DDL for LohnBewegungen, one payroll movement per row. Each date field is
        /// stored both as a DATE and as separate year and month numbers, so the loading code has to
        /// fill every part consistently.
        /// </summary>
        private StringBuilder Create_Table_Lohn_Bewegungen()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append("CREATE TABLE LohnBewegungen (");
            sb.Append("OrgId VARCHAR(100) NOT NULL, ");
            sb.Append("OrgIdName VARCHAR(100) NOT NULL, ");
            sb.Append("Exportdatum DATETIME, ");
            sb.Append("MandantId VARCHAR(100) NOT NULL,");
            // PersId and MandantId are required, while SatzId and DlsId may be NULL.
            sb.Append("PersId VARCHAR(100) NOT NULL,");
            sb.Append("SatzId VARCHAR(100), ");
            sb.Append("DlsId VARCHAR(100), ");
            sb.Append("PersNummer BIGINT,");
            sb.Append("Mandant BIGINT NOT NULL,");
            sb.Append("PlanLoA BIGINT, ");
            sb.Append("LohnartenNummer BIGINT, ");
            sb.Append("LohnartenBezeichnung VARCHAR(255), ");
            sb.Append("Nr_Bezeichnung VARCHAR(255), ");
            sb.Append("Herkunft BIGINT, ");
            sb.Append("Herkunft_Bezeichnung VARCHAR(255), ");
            sb.Append("AbrStatus BIGINT, ");
            sb.Append("AbrStatus_Bezeichnung VARCHAR(255), ");
            sb.Append("Abrechnungsmonat DATE,");
            sb.Append("Abrechnungsmonat_Jahr BIGINT,");
            sb.Append("Abrechnungsmonat_Monat BIGINT,");
            // The PBI_ text columns are limited to ten characters; a longer value makes the insert
            // fail with a truncation error.
            sb.Append("PBI_Abrechnungsmonat_MY VARCHAR(10), ");
            sb.Append("PBI_Abrechnungsmonat_YM VARCHAR(10), ");
            sb.Append("Version BIGINT, ");
            sb.Append("Verrechnungsmonat DATE,");
            sb.Append("Verrechnungsmonat_Jahr BIGINT,");
            sb.Append("Verrechnungsmonat_Monat BIGINT,");
            sb.Append("PBI_Verrechnungsmonat VARCHAR(10), ");
            sb.Append("BewDatumTag BIGINT, ");
            sb.Append("Lohnsatz FLOAT,");
            sb.Append("Prozentsatz FLOAT,");
            sb.Append("Tage FLOAT,");
            sb.Append("StundenEinheit FLOAT,");
            sb.Append("Betrag FLOAT,");
            sb.Append("Kostenstelle BIGINT, ");
            sb.Append("KostenstellenBezeichnung VARCHAR(255), ");
            sb.Append("Kostentraeger BIGINT, ");
            sb.Append("KostentraegerBezeichnung VARCHAR(255), ");
            sb.Append("KontoBuchungsbeleg BIGINT, ");
            sb.Append("Kostenart BIGINT, ");
            sb.Append("Kostenart2 BIGINT, ");
            sb.Append("DLS_Lohnartennummer BIGINT, ");
            sb.Append("DLS_Steuerschluessel VARCHAR(255), ");
            sb.Append("DLS_PauschalsteuerPrz FLOAT, ");
            sb.Append("DLS_Masseinheit VARCHAR(255), ");
            sb.Append("DLS_Pers_Version BIGINT, ");
            sb.Append("VerknuepfteLohnart BIGINT, ");
            // DlsId is nullable, and SQL Server skips foreign key checks for NULL values. Rows
            // without a DlsId therefore load even if StammPersonal is empty, while any non-null
            // DlsId must exist there.
            sb.Append("CONSTRAINT FK_LohnBewegungen_DlsId FOREIGN KEY ([DlsId]) REFERENCES StammPersonal([DlsId]))");

            // As in the other builders, the statement is only returned; it is not executed here.
            return sb;
        }

        #endregion

    }
}
