/*
 * Plain data object holding, per OrgIdName and MandantId, one long value per area named by its
 * properties; it has no logic, so callers set and read every property directly.
 */
namespace TelroVo.DataCube.Parameter
{
    public class AllMandantAllYears
    {
        public string OrgIdName { get; set; }
        /// <summary>
        /// MandantId is kept as text while Mandant is a number; both are stored exactly as
        /// assigned.
        /// </summary>
        public string MandantId { get; set; }
        public long Mandant { get; set; }
        public long Gesamt { get; set; }
        public long Debitoren { get; set; }
        public long Kreditoren { get; set; }
        public long Sachkonten { get; set; }
        public long Uktos { get; set; }
        public long BuDeb { get; set; }
        public long BuKred { get; set; }
        public long BuSach { get; set; }
        public long SusaDeb { get; set; }
        public long SusaKred { get; set; }
        public long SusaSach { get; set; }
        public long OpDeb { get; set; }
        public long OpKred { get; set; }
        public long AusgDeb { get; set; }
        public long AusgKred { get; set; }
        public long Kost1 { get; set; }
        public long Kost2 { get; set; }
        public long AN { get; set; }
    } //Class
} //Namespace
