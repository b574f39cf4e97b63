/*
 * Holds one row of the project entity as plain auto-properties with no logic, plus three factory
 * methods. Each factory hands this instance to another type's constructor or Create method and
 * returns the result. Apart from id, every property is a Nullable<T> or a string, so code reading
 * any column has to handle null. The factories themselves reference no DbContext.
 */
namespace ZalsaLio.EntityFramework
{
    #region Imports

    using System;

    #endregion

    /// <summary>
    /// The class name matches its DbSet property project in BaseEntities, so ctx.project queries
    /// yield instances of this class.
    /// </summary>
    public class project
    {
        /// <summary>
        /// id is the only non-nullable value. A new instance has id 0 until something assigns it.
        /// </summary>
        public int id { get; set; }
        /// <summary>
        /// int_project0, int_project1 and int_project2 are three independent nullable ints. Nothing
        /// in this class links them to other rows or enforces any order between them.
        /// </summary>
        public Nullable<int> int_project0 { get; set; }
        public Nullable<int> int_project1 { get; set; }
        public Nullable<int> int_project2 { get; set; }
        public Nullable<int> int_company { get; set; }
        public string str_jobtype { get; set; }
        public string str_workingsite { get; set; }
        public string str_assigner { get; set; }
        public string str_comment { get; set; }
        public string str_invoiceno { get; set; }
        public Nullable<int> int_status { get; set; }
        /// <summary>
        /// time_start is a DateTime? but time_end is a string. Comparing or sorting the two needs
        /// time_end converted first, and an empty or unparsable string has to be dealt with at that
        /// point.
        /// </summary>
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
        public Nullable<int> int_manager { get; set; }
        public string str_buyeremail { get; set; }
        public string str_freetextsearch { get; set; }
        public Nullable<decimal> dec_latitude { get; set; }
        public Nullable<decimal> dec_longitude { get; set; }
        public Nullable<System.DateTime> time_timestamp { get; set; }
        public Nullable<decimal> dec_heading { get; set; }
        public Nullable<decimal> dec_speed { get; set; }
        public Nullable<System.DateTime> time_received { get; set; }
        /// <summary>
        /// dec_accuracy is int? and the next property, int_supplierinvoicechargepercent, is
        /// decimal?. The prefixes do not always match the CLR type, so read the declaration before
        /// casting or formatting.
        /// </summary>
        public Nullable<int> dec_accuracy { get; set; }
        public Nullable<decimal> int_supplierinvoicechargepercent { get; set; }
        public Nullable<int> int_maxsupplierinvoicecharge { get; set; }
        public string str_xmlcode { get; set; }
        public Nullable<decimal> dec_temperature { get; set; }
        /// <summary>
        /// The status timestamps are numbered 1, 2, 4, 5 and 6, with no time_status3 property, so a
        /// loop over numbers 1 to 6 finds only five of them.
        /// </summary>
        public Nullable<System.DateTime> time_status1 { get; set; }
        public Nullable<System.DateTime> time_status2 { get; set; }
        public Nullable<System.DateTime> time_status4 { get; set; }
        public Nullable<System.DateTime> time_status5 { get; set; }
        public Nullable<System.DateTime> time_status6 { get; set; }
        /// <summary>
        /// Thirty numbered int? slots follow, then thirty string slots. projectview exposes only
        /// numbers 1 to 9 of each, so slots 10 to 30 are not visible through that type.
        /// </summary>
        public Nullable<int> int_custom1 { get; set; }
        public Nullable<int> int_custom2 { get; set; }
        public Nullable<int> int_custom3 { get; set; }
        public Nullable<int> int_custom4 { get; set; }
        public Nullable<int> int_custom5 { get; set; }
        public Nullable<int> int_custom6 { get; set; }
        public Nullable<int> int_custom7 { get; set; }
        public Nullable<int> int_custom8 { get; set; }
        public Nullable<int> int_custom9 { get; set; }
        public Nullable<int> int_custom10 { get; set; }
        public Nullable<int> int_custom11 { get; set; }
        public Nullable<int> int_custom12 { get; set; }
        public Nullable<int> int_custom13 { get; set; }
        public Nullable<int> int_custom14 { get; set; }
        public Nullable<int> int_custom15 { get; set; }
        public Nullable<int> int_custom16 { get; set; }
        public Nullable<int> int_custom17 { get; set; }
        public Nullable<int> int_custom18 { get; set; }
        public Nullable<int> int_custom19 { get; set; }
        public Nullable<int> int_custom20 { get; set; }
        public Nullable<int> int_custom21 { get; set; }
        public Nullable<int> int_custom22 { get; set; }
        public Nullable<int> int_custom23 { get; set; }
        public Nullable<int> int_custom24 { get; set; }
        public Nullable<int> int_custom25 { get; set; }
        public Nullable<int> int_custom26 { get; set; }
        public Nullable<int> int_custom27 { get; set; }
        public Nullable<int> int_custom28 { get; set; }
        public Nullable<int> int_custom29 { get; set; }
        public Nullable<int> int_custom30 { get; set; }
        public string str_customtext1 { get; set; }
        public string str_customtext2 { get; set; }
        public string str_customtext3 { get; set; }
        public string str_customtext4 { get; set; }
        public string str_customtext5 { get; set; }
        public string str_customtext6 { get; set; }
        public string str_customtext7 { get; set; }
        public string str_customtext8 { get; set; }
        public string str_customtext9 { get; set; }
        public string str_customtext10 { get; set; }
        public string str_customtext11 { get; set; }
        public string str_customtext12 { get; set; }
        public string str_customtext13 { get; set; }
        public string str_customtext14 { get; set; }
        public string str_customtext15 { get; set; }
        public string str_customtext16 { get; set; }
        public string str_customtext17 { get; set; }
        public string str_customtext18 { get; set; }
        public string str_customtext19 { get; set; }
        public string str_customtext20 { get; set; }
        public string str_customtext21 { get; set; }
        public string str_customtext22 { get; set; }
        public string str_customtext23 { get; set; }
        public string str_customtext24 { get; set; }
        public string str_customtext25 { get; set; }
        public string str_customtext26 { get; set; }
        public string str_customtext27 { get; set; }
        public string str_customtext28 { get; set; }
        public string str_customtext29 { get; set; }
        public string str_customtext30 { get; set; }
        public string str_project { get; set; }
        /// <summary>
        /// These flags are int?, not bool, so null, 0 and any other value are separate states for
        /// the code that reads them.
        /// </summary>
        public Nullable<int> int_terminatedwithoutfinalinvoice { get; set; }
        public Nullable<int> int_reopenedbysupplierinvoice { get; set; }
        public Nullable<int> int_edinote_exclude { get; set; }


        /// <summary>
        /// Passes this instance to the Workorder constructor; each call builds a new Workorder.
        /// </summary>
        public Workorder CreateWorkorder()
        {
            return new Workorder(this);
        }

        /// <summary>
        ///   Creates a new <see cref="SupplierInvoice" /> for this project.
        /// </summary>
        public SupplierInvoice CreateSupplierInvoice() 
        {
            // The second argument is always null here. projectview.CreateSyncPost forwards a
            // caller's callback in the matching slot, but this factory offers no way to pass one.
            return SupplierInvoice.Create(this, null);
        }
        
        /// <summary>
        ///   Creates a new <see cref="edinote" /> for this project.
        /// </summary>
        public edinote CreateEdiNote() 
        {
            // Same shape as CreateSupplierInvoice: this project and null go to edinote.Create, and
            // its result is returned unchanged.
            return edinote.Create(this, null);
        }
    }
}
