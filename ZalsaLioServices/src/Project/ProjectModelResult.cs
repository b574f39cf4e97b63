/*
 * Adapts a project record from the infrastructure layer to the service-level result interface.
 * Every property delegates to one wrapped IProjectDtoResult. Nothing is copied or converted: each
 * getter reads the wrapped object at call time, so callers see that object's current values in
 * their original types. The only state is the single reference given to the constructor, and it
 * must be set before any property is read.
 */
using ZalsaLio.Core.Infrastructure.Project;
using ZalsaLio.Core.Services.Project;
using System;

namespace ZalsaLio.Services.Project
{
    public class ProjectModelResult : IProjectModelResult
    {
        /// <summary>
        /// The single source for every property below. Being readonly, the wrapper stays bound to
        /// one record for its whole life and cannot be pointed at another.
        /// </summary>
        private readonly IProjectDtoResult _project;

        /// <summary>
        /// Nullable, like most members here, so a missing value on the record reaches callers as
        /// null rather than as a default DateTime.
        /// </summary>
        public DateTime? Created => this._project.Created;

        public string Workingsite => this._project.Workingsite;

        public string ProjectNumber => this._project.ProjectNumber;

        public string No => this._project.No;

        /// <summary>
        /// Custom1 through Custom30 are thirty numeric slots passed through one to one. Renaming or
        /// adding one means matching members on both IProjectModelResult and IProjectDtoResult, or
        /// this class stops compiling.
        /// </summary>
        public int? Custom1 => this._project.Custom1;

        public int? Custom2 => this._project.Custom2;

        public int? Custom3 => this._project.Custom3;

        public int? Custom4 => this._project.Custom4;

        public int? Custom5 => this._project.Custom5;

        public int? Custom6 => this._project.Custom6;

        public int? Custom7 => this._project.Custom7;

        public int? Custom8 => this._project.Custom8;

        public int? Custom9 => this._project.Custom9;

        public int? Custom10 => this._project.Custom10;

        public int? Custom11 => this._project.Custom11;

        public int? Custom12 => this._project.Custom12;

        public int? Custom13 => this._project.Custom13;

        public int? Custom14 => this._project.Custom14;

        public int? Custom15 => this._project.Custom15;

        public int? Custom16 => this._project.Custom16;

        public int? Custom17 => this._project.Custom17;

        public int? Custom18 => this._project.Custom18;

        public int? Custom19 => this._project.Custom19;

        public int? Custom20 => this._project.Custom20;

        public int? Custom21 => this._project.Custom21;

        public int? Custom22 => this._project.Custom22;

        public int? Custom23 => this._project.Custom23;

        public int? Custom24 => this._project.Custom24;

        public int? Custom25 => this._project.Custom25;

        public int? Custom26 => this._project.Custom26;

        public int? Custom27 => this._project.Custom27;

        public int? Custom28 => this._project.Custom28;

        public int? Custom29 => this._project.Custom29;

        public int? Custom30 => this._project.Custom30;

        /// <summary>
        /// CustomText1 through CustomText30 mirror the numeric slots as strings. A null on the
        /// record stays null here; no empty-string substitution happens.
        /// </summary>
        public string CustomText1 => this._project.CustomText1;

        public string CustomText2 => this._project.CustomText2;

        public string CustomText3 => this._project.CustomText3;

        public string CustomText4 => this._project.CustomText4;

        public string CustomText5 => this._project.CustomText5;

        public string CustomText6 => this._project.CustomText6;

        public string CustomText7 => this._project.CustomText7;

        public string CustomText8 => this._project.CustomText8;

        public string CustomText9 => this._project.CustomText9;

        public string CustomText10 => this._project.CustomText10;

        public string CustomText11 => this._project.CustomText11;

        public string CustomText12 => this._project.CustomText12;

        public string CustomText13 => this._project.CustomText13;

        public string CustomText14 => this._project.CustomText14;

        public string CustomText15 => this._project.CustomText15;

        public string CustomText16 => this._project.CustomText16;

        public string CustomText17 => this._project.CustomText17;

        public string CustomText18 => this._project.CustomText18;

        public string CustomText19 => this._project.CustomText19;

        public string CustomText20 => this._project.CustomText20;

        public string CustomText21 => this._project.CustomText21;

        public string CustomText22 => this._project.CustomText22;

        public string CustomText23 => this._project.CustomText23;

        public string CustomText24 => this._project.CustomText24;

        public string CustomText25 => this._project.CustomText25;

        public string CustomText26 => this._project.CustomText26;

        public string CustomText27 => this._project.CustomText27;

        public string CustomText28 => this._project.CustomText28;

        public string CustomText29 => this._project.CustomText29;

        public string CustomText30 => this._project.CustomText30;

        public int? Status => this._project.Status;

        public int? DebitMethod => this._project.DebitMethod;

        /// <summary>
        /// Project0, Project1 and Project2 are read straight from the project record. In
        /// SupplierInvoiceDto the same-named values come from reference segments instead.
        /// </summary>
        public int? Project0 => this._project.Project0;

        public int? Project1 => this._project.Project1;

        public int? Project2 => this._project.Project2;

        public DateTime? Start => this._project.Start;

        public string Assigner => this._project.Assigner;

        public int? Office => this._project.Office;

        public int? Company => this._project.Company;

        public DateTime? Modified => this._project.Modified;

        public string LastInvoice => this._project.LastInvoice;

        public int? Manager => this._project.Manager;

        public string City => this._project.City;

        public string PriceList => this._project.PriceList;

        public string InvoiceAddress1 => this._project.InvoiceAddress1;

        public string InvoiceAddress2 => this._project.InvoiceAddress2;

        public string InvoicePostCode => this._project.InvoicePostCode;

        public string InvoiceCity => this._project.InvoiceCity;

        /// <summary>
        /// These StatusN members are nullable timestamps, separate from the integer Status above,
        /// and are forwarded as they are.
        /// </summary>
        public DateTime? Status1 => this._project.Status1;

        public DateTime? Status2 => this._project.Status2;

        public DateTime? Status4 => this._project.Status4;

        public DateTime? Status5 => this._project.Status5;

        public DateTime? Status6 => this._project.Status6;

        public string BuyerName => this._project.BuyerName;

        public string BuyerPhone => this._project.BuyerPhone;

        public string Notes => this._project.Notes;

        public string BuyerEmail => this._project.BuyerEmail;

        public string InvoiceMarking => this._project.InvoiceMarking;

        public int? ReOpenedBysupplierInvoice => this._project.ReOpenedBysupplierInvoice;

        public string InvoiceEmail => this._project.InvoiceEmail;

        public string Corporateno => this._project.Corporateno;

        /// <summary>
        /// The coordinates keep decimal precision through the wrapper, with no rounding or
        /// conversion.
        /// </summary>
        public decimal? Latitude => this._project.Latitude;

        public decimal? Longitude => this._project.Longitude;

        public string Comment => this._project.Comment;

        public int? Price => this._project.Price;

        /// <summary>
        /// End is a string while Start is a DateTime?, so callers get whatever text the record
        /// holds, not a parsed date.
        /// </summary>
        public string End => this._project.End;

        /// <summary>
        /// Id is non-nullable, so reading it always yields a number from the record, never null.
        /// </summary>
        public int Id => this._project.Id;

        public string ManagerName => this._project.ManagerName;

        /// <summary>
        /// Stores the reference without a null check. If null is passed, construction succeeds and
        /// the first property read throws NullReferenceException.
        /// </summary>
        public ProjectModelResult(IProjectDtoResult project)
        {
            this._project = project;
        }
    }
}
