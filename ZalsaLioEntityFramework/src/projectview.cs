/*
 * Describes a second entity type carrying most of project's columns in a different order, plus two
 * string columns, time_lastinvoice and time_latestinvoice. It has only custom slots 1 to 9 and no
 * int_edinote_exclude. Its one method passes the instance and an optional callback to
 * ExternalSync.Create, which ties this type to the ExternalSyncs set in BaseEntities. Because it
 * is a separate type from project, the context tracks the two independently.
 */
namespace ZalsaLio.EntityFramework
{
    #region Imports

    using System;

    #endregion

    /// <summary>
    /// Loaded through the projectview set in BaseEntities. An instance here is tracked apart from
    /// any project instance.
    /// </summary>
    public class projectview
    {
        public int id { get; set; }
        public Nullable<int> int_project0 { get; set; }
        public Nullable<int> int_project1 { get; set; }
        public Nullable<int> int_project2 { get; set; }
        public Nullable<int> int_company { get; set; }
        public string str_jobtype { get; set; }
        /// <summary>
        /// int_custom1 sits here, apart from int_custom2 to int_custom9 further down. Mapping goes
        /// by name, so the position has no effect, but readers scanning the custom block should
        /// look in both places.
        /// </summary>
        public Nullable<int> int_custom1 { get; set; }
        public string str_workingsite { get; set; }
        public string str_assigner { get; set; }
        public string str_comment { get; set; }
        public string str_invoiceno { get; set; }
        public Nullable<int> int_status { get; set; }
        public Nullable<System.DateTime> time_start { get; set; }
        public string time_end { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public string str_corporateno { get; set; }
        public string str_invoicemarking { get; set; }
        public string str_invoice_name { get; set; }
        public string str_invoice_address1 { get; set; }
        public string str_invoice_address2 { get; set; }
        public string str_invoice_postcode { get; set; }
        public string str_invoice_city { get; set; }
        public string str_invoice_phone { get; set; }
        public string str_invoice_mobile { get; set; }
        public string str_invoice_fax { get; set; }
        public string str_invoice_email { get; set; }
        public string str_no { get; set; }
        public string str_notes { get; set; }
        public Nullable<int> int_debitmethod { get; set; }
        public Nullable<int> int_price { get; set; }
        public string str_pricelist { get; set; }
        public string str_invoicetext { get; set; }
        public string str_buyername { get; set; }
        public string str_buyerphone { get; set; }
        public Nullable<int> int_office { get; set; }
        public string str_city { get; set; }
        public string str_project { get; set; }
        /// <summary>
        /// time_lastinvoice and time_latestinvoice are strings, and project has no property of
        /// either name.
        /// </summary>
        public string time_lastinvoice { get; set; }
        public Nullable<int> int_manager { get; set; }
        public string str_buyeremail { get; set; }
        public string time_latestinvoice { get; set; }
        public string str_freetextsearch { get; set; }
        public Nullable<decimal> dec_latitude { get; set; }
        public Nullable<decimal> dec_longitude { get; set; }
        public Nullable<System.DateTime> time_timestamp { get; set; }
        public Nullable<decimal> dec_heading { get; set; }
        public Nullable<decimal> dec_speed { get; set; }
        public Nullable<System.DateTime> time_received { get; set; }
        public Nullable<int> dec_accuracy { get; set; }
        public Nullable<decimal> int_supplierinvoicechargepercent { get; set; }
        public Nullable<int> int_maxsupplierinvoicecharge { get; set; }
        public string str_xmlcode { get; set; }
        public Nullable<decimal> dec_temperature { get; set; }
        public Nullable<System.DateTime> time_status1 { get; set; }
        public Nullable<System.DateTime> time_status2 { get; set; }
        public Nullable<System.DateTime> time_status4 { get; set; }
        public Nullable<System.DateTime> time_status5 { get; set; }
        public Nullable<System.DateTime> time_status6 { get; set; }
        public Nullable<int> int_custom2 { get; set; }
        public Nullable<int> int_custom3 { get; set; }
        public Nullable<int> int_custom4 { get; set; }
        public Nullable<int> int_custom5 { get; set; }
        public Nullable<int> int_custom6 { get; set; }
        public Nullable<int> int_custom7 { get; set; }
        public Nullable<int> int_custom8 { get; set; }
        public Nullable<int> int_custom9 { get; set; }
        public string str_customtext1 { get; set; }
        public string str_customtext2 { get; set; }
        public string str_customtext3 { get; set; }
        public string str_customtext4 { get; set; }
        public string str_customtext5 { get; set; }
        public string str_customtext6 { get; set; }
        public string str_customtext7 { get; set; }
        public string str_customtext8 { get; set; }
        public string str_customtext9 { get; set; }
        public Nullable<int> int_terminatedwithoutfinalinvoice { get; set; }
        public Nullable<int> int_reopenedbysupplierinvoice { get; set; }

        /// <summary>
        /// The callback defaults to null and is forwarded unchanged, so CreateSyncPost() and
        /// CreateSyncPost(null) behave the same. ExternalSync.Create receives this view and the
        /// callback, and its result is returned as is.
        /// </summary>
        public ExternalSync CreateSyncPost(Action<ExternalSync> properties = null)
        {
            return ExternalSync.Create(this,properties);
        }
    }
}
