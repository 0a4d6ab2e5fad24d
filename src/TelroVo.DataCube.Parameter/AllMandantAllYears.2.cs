/*
 * Carries one row of two text identifiers and a set of Int64 counters, with no logic of its own.
 */
namespace TelroVo.DataCube.Parameter
{
    using System;

    public class AllMandantAllYears
    {
        /// <summary>
        /// OrgIdName and MandantId have no initializer and stay null until set.
        /// </summary>
        public string OrgIdName
        {
            get;
            set;
        }

        /// <summary>
        /// MandantId is text and Mandant an Int64; nothing in this class ties one value to the
        /// other.
        /// </summary>
        public string MandantId
        {
            get;
            set;
        }

        public Int64 Mandant
        {
            get;
            set;
        }

        /// <summary>
        /// Every counter starts at 0 and its setter has no check, so a counter never assigned reads
        /// as 0 and negative values are accepted.
        /// </summary>
        public Int64 Gesamt
        {
            get;
            set;
        }

        public Int64 Debitoren
        {
            get;
            set;
        }

        public Int64 Kreditoren
        {
            get;
            set;
        }

        public Int64 Sachkonten
        {
            get;
            set;
        }

        public Int64 Uktos
        {
            get; set;
        }

        public Int64 BuDeb
        {
            get; set;
        }

        public Int64 BuKred
        {
            get; set;
        }

        public Int64 BuSach
        {
            get; set;
        }

        public Int64 SusaDeb
        {
            get; set;
        }

        public Int64 SusaKred
        {
            get; set;
        }

        public Int64 SusaSach
        {
            get; set;
        }

        public Int64 OpDeb
        {
            get; set;
        }

        public Int64 OpKred
        {
            get; set;
        }

        public Int64 AusgDeb
        {
            get; set;
        }

        public Int64 AusgKred
        {
            get; set;
        }

        public Int64 Kost1
        {
            get; set;
        }

        public Int64 Kost2
        {
            get; set;
        }

        public Int64 AN
        {
            get; set;
        }
    }
}
