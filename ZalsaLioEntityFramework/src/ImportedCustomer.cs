/*
 * An Entity Framework entity for one imported_customer row. Most properties keep the snake-case
 * column names and map by convention, while the last four use Column attributes to expose
 * PascalCase names. Only id is non-nullable, so every other column may be NULL in the database and
 * loads as null.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("imported_customer")]
    public class ImportedCustomer
    {
        /// <summary>
        /// Taken as the key by EF's id naming convention.
        /// </summary>
        public int id { get; set; }
        public int? int_company { get; set; }
        public string str_no { get; set; }
        public string str_corporateno { get; set; }
        public string str_assigner { get; set; }
        public string str_invoice_name { get; set; }
        public string str_invoice_address1 { get; set; }
        public string str_invoice_address2 { get; set; }
        public string str_invoice_postcode { get; set; }
        public string str_invoice_city { get; set; }
        public string str_invoice_phone { get; set; }
        public string str_pricelist { get; set; }
        public string str_invoice_mobile { get; set; }
        public string str_invoice_fax { get; set; }
        public string str_invoice_email { get; set; }
        public string str_comment { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_buildservice { get; set; }
        public string str_discount_agreement { get; set; }
        public int? int_nodelete { get; set; }
        public string str_paycond { get; set; }
        public string str_vatno { get; set; }
        public int? int_einvoice_enabled { get; set; }
        public int? int_inactive { get; set; }
        public Guid? guid_id { get; set; }
        public string str_electronic_reference { get; set; }
        /// <summary>
        /// int_project0 to int_project2 are three separate nullable columns, not a collection, so
        /// code must address each one by name.
        /// </summary>
        public int? int_project0 { get; set; }
        public int? int_project1 { get; set; }
        public int? int_project2 { get; set; }
        public string str_customer_category { get; set; }
        public int? int_printoption_invoice { get; set; }
        public string str_customer_notes { get; set; }
        public string str_bookkeeping_template { get; set; }
        public int? int_private_customer { get; set; }
        public string str_einvoice_id { get; set; }

        /// <summary>
        /// LINQ queries use AdministrationFee, but the database column stays
        /// dec_administration_fee, so raw SQL must use the column name.
        /// </summary>
        [Column("dec_administration_fee")]
        public decimal? AdministrationFee { get; set; }

        [Column("str_tax_reduction_description_or_property")]
        public string TaxReductionDescriptionOrProperty { get; set; }

        [Column("str_tax_reduction_housing_cooperative_identity_number")]
        public string TaxReductionHousingCooperativeIdentityNumber { get; set; }

        /// <summary>
        /// ManualExport maps to int_manualexport; as a nullable int, a row with no value reads as
        /// null rather than 0.
        /// </summary>
        [Column("int_manualexport")]
        public int? ManualExport { get; set; }
    }
}
