/*
 * Carries one project record as a flat set of get/set properties behind IProjectDtoResult, with no
 * logic of its own. Apart from Id, every value-typed property is nullable, so a missing value
 * reads as null instead of a default. The strings are also null when unset. Nothing here checks or
 * links values, so any rules on them belong to whatever code fills or reads the object.
 */
using System;
using ZalsaLio.Core.Infrastructure.Project;

namespace ZalsaLio.Infrastructure.Project
{
    public class ProjectDtoResult : IProjectDtoResult
    {
        /// <summary>
        /// Id is the only non-nullable number, so an object that was never filled reports 0 rather
        /// than null.
        /// </summary>
        public int Id { get; set; }
        public DateTime? Created { get; set; }
        public string Workingsite { get; set; }
        public string ProjectNumber { get; set; }
        public string No { get; set; }
        /// <summary>
        /// Custom1 through Custom30 are thirty nullable integer slots numbered in sequence; this
        /// class gives them no fixed meaning.
        /// </summary>
        public int? Custom1 { get; set; }
        public int? Custom2 { get; set; }
        public int? Custom3 { get; set; }
        public int? Custom4 { get; set; }
        public int? Custom5 { get; set; }
        public int? Custom6 { get; set; }
        public int? Custom7 { get; set; }
        public int? Custom8 { get; set; }
        public int? Custom9 { get; set; }
        public int? Custom10 { get; set; }
        public int? Custom11 { get; set; }
        public int? Custom12 { get; set; }
        public int? Custom13 { get; set; }
        public int? Custom14 { get; set; }
        public int? Custom15 { get; set; }
        public int? Custom16 { get; set; }
        public int? Custom17 { get; set; }
        public int? Custom18 { get; set; }
        public int? Custom19 { get; set; }
        public int? Custom20 { get; set; }
        public int? Custom21 { get; set; }
        public int? Custom22 { get; set; }
        public int? Custom23 { get; set; }
        public int? Custom24 { get; set; }
        public int? Custom25 { get; set; }
        public int? Custom26 { get; set; }
        public int? Custom27 { get; set; }
        public int? Custom28 { get; set; }
        public int? Custom29 { get; set; }
        public int? Custom30 { get; set; }

        /// <summary>
        /// CustomText1 through CustomText30 are thirty free-text strings that follow the same
        /// numbering as the integer slots.
        /// </summary>
        public string CustomText1 { get; set; }
        public string CustomText2 { get; set; }
        public string CustomText3 { get; set; }
        public string CustomText4 { get; set; }
        public string CustomText5 { get; set; }
        public string CustomText6 { get; set; }
        public string CustomText7 { get; set; }
        public string CustomText8 { get; set; }
        public string CustomText9 { get; set; }
        public string CustomText10 { get; set; }
        public string CustomText11 { get; set; }
        public string CustomText12 { get; set; }
        public string CustomText13 { get; set; }
        public string CustomText14 { get; set; }
        public string CustomText15 { get; set; }
        public string CustomText16 { get; set; }
        public string CustomText17 { get; set; }
        public string CustomText18 { get; set; }
        public string CustomText19 { get; set; }
        public string CustomText20 { get; set; }
        public string CustomText21 { get; set; }
        public string CustomText22 { get; set; }
        public string CustomText23 { get; set; }
        public string CustomText24 { get; set; }
        public string CustomText25 { get; set; }
        public string CustomText26 { get; set; }
        public string CustomText27 { get; set; }
        public string CustomText28 { get; set; }
        public string CustomText29 { get; set; }
        public string CustomText30 { get; set; }

        /// <summary>
        /// Status, DebitMethod and the numbered Project fields hold nullable integers whose meaning
        /// is set outside this class.
        /// </summary>
        public int? Status { get; set; }
        public int? DebitMethod { get; set; }
        public int? Project0 { get; set; }
        public int? Project1 { get; set; }
        public int? Project2 { get; set; }
        /// <summary>
        /// Start, Created and Modified are nullable DateTime values while End is declared as a
        /// string, so code that compares End with them has to convert it first.
        /// </summary>
        public DateTime? Start { get; set; }
        public string Assigner { get; set; }
        public int? Office { get; set; }
        public int? Company { get; set; }
        public DateTime? Modified { get; set; }
        public string LastInvoice { get; set; }
        /// <summary>
        /// Manager is a nullable integer and ManagerName a separate string; nothing here keeps the
        /// two in step.
        /// </summary>
        public int? Manager { get; set; }
        public string ManagerName { get; set; }
        public string City { get; set; }
        public string PriceList { get; set; }
        public string InvoiceAddress1 { get; set; }
        public string InvoiceAddress2 { get; set; }
        public string InvoicePostCode { get; set; }
        public string InvoiceCity { get; set; }
        /// <summary>
        /// The numbered Status fields are nullable dates, separate from the integer Status above.
        /// </summary>
        public DateTime? Status1 { get; set; }
        public DateTime? Status2 { get; set; }
        public DateTime? Status4 { get; set; }
        public DateTime? Status5 { get; set; }
        public DateTime? Status6 { get; set; }
        public string BuyerName { get; set; }
        public string BuyerPhone { get; set; }
        public string Notes { get; set; }
        public string BuyerEmail { get; set; }
        public string InvoiceMarking { get; set; }
        public int? ReOpenedBysupplierInvoice { get; set; }
        public string InvoiceEmail { get; set; }
        public string Corporateno { get; set; }
        /// <summary>
        /// Latitude and Longitude use nullable decimal, which keeps exact decimal digits rather
        /// than binary floating point.
        /// </summary>
        public decimal? Latitude { get; set; }
        public decimal? Longitude { get; set; }
        public string Comment { get; set; }
        /// <summary>
        /// Price is a nullable integer, so it holds whole numbers only.
        /// </summary>
        public int? Price { get; set; }
        public string End { get; set; }
    }
}
