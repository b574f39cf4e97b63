using System;

namespace ZalsaLio.Core.Infrastructure.Project
{
    /// <summary>
    ///  Defines the methods and properties of the ProjectDtoResult.
    /// </summary>
    public interface IProjectDtoResult
    {
        /// <summary>
        /// Project Id
        /// </summary>
        int Id { get; }

        /// <summary>
        /// Projects Created
        /// </summary>
        DateTime? Created { get; }

        /// <summary>
        /// Project Workingsite
        /// </summary>
        string Workingsite { get; }

        /// <summary>
        /// Project ProjectNumber
        /// </summary>
        string ProjectNumber { get; }

        /// <summary>
        /// Project No
        /// </summary>
        string No { get; }

        /// <summary>
        /// Project Custom1
        /// </summary>
        int? Custom1 { get; }

        /// <summary>
        /// Project Custom2
        /// </summary>
        int? Custom2 { get; }

        /// <summary>
        /// Project Custom3
        /// </summary>
        int? Custom3 { get; }

        /// <summary>
        /// Project Custom4
        /// </summary>
        int? Custom4 { get; }

        /// <summary>
        /// Project Custom5
        /// </summary>
        int? Custom5 { get; }

        /// <summary>
        /// Project Custom6
        /// </summary>
        int? Custom6 { get; }

        /// <summary>
        /// Project Custom7
        /// </summary>
        int? Custom7 { get; }

        /// <summary>
        /// Project Custom8
        /// </summary>
        int? Custom8 { get; }

        /// <summary>
        /// Project Custom9
        /// </summary>
        int? Custom9 { get; }

        /// <summary>
        /// Project Custom10
        /// </summary>
        int? Custom10 { get; }

        /// <summary>
        /// Project Custom11
        /// </summary>
        int? Custom11 { get; }

        /// <summary>
        /// Project Custom12
        /// </summary>
        int? Custom12 { get; }

        /// <summary>
        /// Project Custom13
        /// </summary>
        int? Custom13 { get; }

        /// <summary>
        /// Project Custom14
        /// </summary>
        int? Custom14 { get; }

        /// <summary>
        /// Project Custom15
        /// </summary>
        int? Custom15 { get; }

        /// <summary>
        /// Project Custom16
        /// </summary>
        int? Custom16 { get; }

        /// <summary>
        /// Project Custom17
        /// </summary>
        int? Custom17 { get; }

        /// <summary>
        /// Project Custom18
        /// </summary>
        int? Custom18 { get; }

        /// <summary>
        /// Project Custom19
        /// </summary>
        int? Custom19 { get; }

        /// <summary>
        /// Project Custom20
        /// </summary>
        int? Custom20 { get; }

        /// <summary>
        /// Project Custom21
        /// </summary>
        int? Custom21 { get; }

        /// <summary>
        /// Project Custom22
        /// </summary>
        int? Custom22 { get; }

        /// <summary>
        /// Project Custom23
        /// </summary>
        int? Custom23 { get; }

        /// <summary>
        /// Project Custom24
        /// </summary>
        int? Custom24 { get; }

        /// <summary>
        /// Project Custom25
        /// </summary>
        int? Custom25 { get; }

        /// <summary>
        /// Project Custom26
        /// </summary>
        int? Custom26 { get; }

        /// <summary>
        /// Project Custom27
        /// </summary>
        int? Custom27 { get; }

        /// <summary>
        /// Project Custom28
        /// </summary>
        int? Custom28 { get; }

        /// <summary>
        /// Project Custom29
        /// </summary>
        int? Custom29 { get; }

        /// <summary>
        /// Project Custom30
        /// </summary>
        int? Custom30 { get; }

        /// <summary>
        /// Project CustomText1
        /// </summary>
        string CustomText1 { get; }

        /// <summary>
        /// Project CustomText2
        /// </summary>
        string CustomText2 { get; }

        /// <summary>
        /// Project CustomText3
        /// </summary>
        string CustomText3 { get; }

        /// <summary>
        /// Project CustomText4
        /// </summary>
        string CustomText4 { get; }

        /// <summary>
        /// Project CustomText5
        /// </summary>
        string CustomText5 { get; }

        /// <summary>
        /// Project CustomText6
        /// </summary>
        string CustomText6 { get; }

        /// <summary>
        /// Project CustomText7
        /// </summary>
        string CustomText7 { get; }

        /// <summary>
        /// Project CustomText8
        /// </summary>
        string CustomText8 { get; }

        /// <summary>
        /// Project CustomText9
        /// </summary>
        string CustomText9 { get; }

        /// <summary>
        /// Project CustomText10
        /// </summary>
        string CustomText10 { get; }

        /// <summary>
        /// Project CustomText11
        /// </summary>
        string CustomText11 { get; }

        /// <summary>
        /// Project CustomText12
        /// </summary>
        string CustomText12 { get; }

        /// <summary>
        /// Project CustomText13
        /// </summary>
        string CustomText13 { get; }

        /// <summary>
        /// Project CustomText14
        /// </summary>
        string CustomText14 { get; }

        /// <summary>
        /// Project CustomText15
        /// </summary>
        string CustomText15 { get; }

        /// <summary>
        /// Project CustomText16
        /// </summary>
        string CustomText16 { get; }

        /// <summary>
        /// Project CustomText17
        /// </summary>
        string CustomText17 { get; }

        /// <summary>
        /// Project CustomText18
        /// </summary>
        string CustomText18 { get; }

        /// <summary>
        /// Project CustomText19
        /// </summary>
        string CustomText19 { get; }

        /// <summary>
        /// Project CustomText20
        /// </summary>
        string CustomText20 { get; }

        /// <summary>
        /// Project CustomText21
        /// </summary>
        string CustomText21 { get; }

        /// <summary>
        /// Project CustomText22
        /// </summary>
        string CustomText22 { get; }

        /// <summary>
        /// Project CustomText23
        /// </summary>
        string CustomText23 { get; }

        /// <summary>
        /// Project CustomText24
        /// </summary>
        string CustomText24 { get; }

        /// <summary>
        /// Project CustomText25
        /// </summary>
        string CustomText25 { get; }

        /// <summary>
        /// Project CustomText26
        /// </summary>
        string CustomText26 { get; }

        /// <summary>
        /// Project CustomText27
        /// </summary>
        string CustomText27 { get; }

        /// <summary>
        /// Project CustomText28
        /// </summary>
        string CustomText28 { get; }

        /// <summary>
        /// Project CustomText29
        /// </summary>
        string CustomText29 { get; }

        /// <summary>
        /// Project CustomText30
        /// </summary>
        string CustomText30 { get; }

        /// <summary>
        /// Project Status
        /// </summary>
        int? Status { get; }

        /// <summary>
        /// Project DebitMethod
        /// </summary>
        int? DebitMethod { get; }

        /// <summary>
        /// Project Project0
        /// </summary>
        int? Project0 { get; }

        /// <summary>
        /// Project Project1
        /// </summary>
        int? Project1 { get; }

        /// <summary>
        /// Project Project2
        /// </summary>
        int? Project2 { get; }

        /// <summary>
        /// Project Start
        /// </summary>
        DateTime? Start { get; }

        /// <summary>
        /// Project Assigner
        /// </summary>
        string Assigner { get; }

        /// <summary>
        /// Project Office
        /// </summary>
        int? Office { get; }

        /// <summary>
        /// Project CompanyId
        /// </summary>
        int? Company { get; }

        /// <summary>
        /// Project Modified
        /// </summary>
        DateTime? Modified { get; }

        /// <summary>
        /// Project LastInvoice, held as a string rather than a date, unlike Created and Modified.
        /// </summary>
        string LastInvoice { get; }

        /// <summary>
        /// Project Manager
        /// </summary>
        int? Manager { get; }

        /// <summary>
        /// Project City
        /// </summary>
        string City { get; }

        /// <summary>
        /// Project PriceList, held as a string.
        /// </summary>
        string PriceList { get; }

        /// <summary>
        /// Project InvoiceAddress1
        /// </summary>
        string InvoiceAddress1 { get; }

        /// <summary>
        /// Project InvoiceAddress2
        /// </summary>
        string InvoiceAddress2 { get; }

        /// <summary>
        /// Project InvoicePostCode
        /// </summary>
        string InvoicePostCode { get; }

        /// <summary>
        /// Project InvoiceCity
        /// </summary>
        string InvoiceCity { get; }

        /// <summary>
        /// Project Status1
        /// </summary>
        DateTime? Status1 { get; }

        /// <summary>
        /// Project Status2
        /// </summary>
        DateTime? Status2 { get; }

        /// <summary>
        /// ProjectStatus4
        /// </summary>
        DateTime? Status4 { get; }

        /// <summary>
        /// Project Status5
        /// </summary>
        DateTime? Status5 { get; }

        /// <summary>
        /// Project Status6
        /// </summary>
        DateTime? Status6 { get; }

        /// <summary>
        /// Project BuyerName
        /// </summary>
        string BuyerName { get; }

        /// <summary>
        /// Project BuyerPhone
        /// </summary>
        string BuyerPhone { get; }

        /// <summary>
        /// Project Notes
        /// </summary>
        string Notes { get; }

        /// <summary>
        /// Project BuyerEmail
        /// </summary>
        string BuyerEmail { get; }

        /// <summary>
        /// Project InvoiceMarking
        /// </summary>
        string InvoiceMarking { get; }

        /// <summary>
        /// Project ReOpenedBysupplierInvoice, a nullable int.
        /// </summary>
        int? ReOpenedBysupplierInvoice { get; }

        /// <summary>
        /// Project InvoiceEmail, separate from BuyerEmail above.
        /// </summary>
        string InvoiceEmail { get; }

        /// <summary>
        /// Project Corporateno
        /// </summary>
        string Corporateno { get; }

        /// <summary>
        /// Project Latitude
        /// </summary>
        decimal? Latitude { get; }
        /// <summary>
        /// Project Longitude
        /// </summary>
        decimal? Longitude { get; }

        /// <summary>
        /// Project Comment, separate from Notes above.
        /// </summary>
        string Comment { get; }

        /// <summary>
        /// Project Price
        /// </summary>
        int? Price { get; }

        /// <summary>
        /// Project End
        /// </summary>
        string End { get; }

        /// <summary>
        /// Project ManagerName
        /// </summary>
        string ManagerName { get; }
    }
}
