/*
 * Flat record of settable properties with no logic. Every property is a string, DateTime?,
 * decimal?, int? or int, so Mapping.SimpleMapping treats each one as a simple type and copies it
 * directly. Several date-like time_ fields are held as text rather than DateTime?, so callers must
 * parse them before comparing them or doing arithmetic.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Entity.Spatial;

namespace ZalsaLio.EntityFramework
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;
    using System.Data.Entity.Spatial;

    public class workorderview
    {
        /// <summary>
        /// Non-nullable, so an unset instance has id 0. If Entity Framework maps this class, its
        /// naming convention takes id as the key.
        /// </summary>
        public int id { get; set; }

        public int? int_project0 { get; set; }

        public int? int_project1 { get; set; }

        public int? int_project2 { get; set; }

        public int? int_company { get; set; }

        public string str_workingsite { get; set; }

        public string str_comment { get; set; }

        public int? int_status { get; set; }

        /// <summary>
        /// time_start is a DateTime? but time_end below is a string, so the two cannot be compared
        /// without parsing time_end.
        /// </summary>
        public DateTime? time_start { get; set; }

        public string time_end { get; set; }

        public DateTime? time_created { get; set; }

        public DateTime? time_modified { get; set; }

        public string str_corporateno { get; set; }

        public string str_assigner { get; set; }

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

        public string str_description { get; set; }

        public string str_contactperson { get; set; }

        public string str_contactphone { get; set; }

        public int? int_debitmethod { get; set; }

        public int? int_price { get; set; }

        public int? int_subcontent { get; set; }

        public int? int_ordertype { get; set; }

        public int? int_office { get; set; }

        public int? int_salesman { get; set; }

        public string str_pricelist { get; set; }

        public string str_time { get; set; }

        public string str_buyername { get; set; }

        public string str_buyerphone { get; set; }

        public string str_city { get; set; }

        public int? int_flags { get; set; }

        public string str_ordermarking { get; set; }

        public int? int_preinvoice { get; set; }

        public string str_project { get; set; }

        /// <summary>
        /// Held as text, unlike time_created and time_modified above.
        /// </summary>
        public string time_invoiced { get; set; }

        public int? int_manager { get; set; }

        public string str_contactemail { get; set; }

        public string str_buyeremail { get; set; }

        public decimal? dec_latitude { get; set; }

        public decimal? dec_longitude { get; set; }

        public DateTime? time_timestamp { get; set; }

        public decimal? dec_heading { get; set; }

        public decimal? dec_speed { get; set; }

        public DateTime? time_received { get; set; }

        /// <summary>
        /// Typed int? despite its dec_ prefix, so only whole numbers fit, while the other dec_
        /// fields are decimal?.
        /// </summary>
        public int? dec_accuracy { get; set; }

        /// <summary>
        /// Nullable here, while int_hassplitreference at the end is a plain int.
        /// </summary>
        public int? int_splitreference { get; set; }

        public string time_yearmonth { get; set; }

        public string str_year { get; set; }

        public int? int_scheme_exists { get; set; }

        /// <summary>
        /// Stored as plain text; nothing in this class parses or checks it as XML.
        /// </summary>
        public string str_xmlcode { get; set; }

        /// <summary>
        /// Start of seventeen _separate strings that parallel the corporate number, assigner,
        /// invoice marking, nine invoice fields, number, price list and three buyer fields above.
        /// Each is set on its own, and nothing here keeps the pairs in step.
        /// </summary>
        public string str_corporateno_separate { get; set; }

        public string str_assigner_separate { get; set; }

        public string str_invoicemarking_separate { get; set; }

        public string str_invoice_name_separate { get; set; }

        public string str_invoice_address1_separate { get; set; }

        public string str_invoice_address2_separate { get; set; }

        public string str_invoice_postcode_separate { get; set; }

        public string str_invoice_city_separate { get; set; }

        public string str_invoice_phone_separate { get; set; }

        public string str_invoice_mobile_separate { get; set; }

        public string str_invoice_fax_separate { get; set; }

        public string str_invoice_email_separate { get; set; }

        public string str_no_separate { get; set; }

        public string str_pricelist_separate { get; set; }

        public string str_buyername_separate { get; set; }

        public string str_buyerphone_separate { get; set; }

        public string str_buyeremail_separate { get; set; }

        /// <summary>
        /// Held as text, so it cannot be ordered as a date without parsing.
        /// </summary>
        public string time_lasttimereport { get; set; }

        /// <summary>
        /// Seven nullable timestamps, time_status0 through time_status6, each null until a value is
        /// assigned.
        /// </summary>
        public DateTime? time_status0 { get; set; }

        public DateTime? time_status1 { get; set; }

        public DateTime? time_status2 { get; set; }

        public DateTime? time_status3 { get; set; }

        public DateTime? time_status4 { get; set; }

        public DateTime? time_status5 { get; set; }

        public DateTime? time_status6 { get; set; }

        public string str_external_reference { get; set; }

        /// <summary>
        /// Thirty nullable int slots, int_custom1 through int_custom30, with no meaning fixed by
        /// this class.
        /// </summary>
        public int? int_custom1 { get; set; }

        public int? int_custom2 { get; set; }

        public int? int_custom3 { get; set; }

        public int? int_custom4 { get; set; }

        public int? int_custom5 { get; set; }

        public int? int_custom6 { get; set; }

        public int? int_custom7 { get; set; }

        public int? int_custom8 { get; set; }

        public int? int_custom9 { get; set; }

        public int? int_custom10 { get; set; }

        public int? int_custom11 { get; set; }

        public int? int_custom12 { get; set; }

        public int? int_custom13 { get; set; }

        public int? int_custom14 { get; set; }

        public int? int_custom15 { get; set; }

        public int? int_custom16 { get; set; }

        public int? int_custom17 { get; set; }

        public int? int_custom18 { get; set; }

        public int? int_custom19 { get; set; }

        public int? int_custom20 { get; set; }

        public int? int_custom21 { get; set; }

        public int? int_custom22 { get; set; }

        public int? int_custom23 { get; set; }

        public int? int_custom24 { get; set; }

        public int? int_custom25 { get; set; }

        public int? int_custom26 { get; set; }

        public int? int_custom27 { get; set; }

        public int? int_custom28 { get; set; }

        public int? int_custom29 { get; set; }

        public int? int_custom30 { get; set; }

        /// <summary>
        /// Thirty string slots, str_customtext1 through str_customtext30, independent of the
        /// int_custom slot with the same number.
        /// </summary>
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

        /// <summary>
        /// The _actual fields for assigner, buyer name and buyer phone sit beside the base and
        /// _separate versions as a third independent value.
        /// </summary>
        public string str_assigner_actual { get; set; }

        /// <summary>
        /// Five nullable day counts, so a missing count is null rather than 0. Nothing in this
        /// class derives them from the time fields.
        /// </summary>
        public int? int_days_nyinkommen_pagaende { get; set; }

        public int? int_days_nyinkommen_avslutad { get; set; }

        public int? int_days_avslutad_fakturerad { get; set; }

        public int? int_days_nyinkommen_fakturerad { get; set; }

        public int? int_days_lasttimereport_fakturerad { get; set; }

        /// <summary>
        /// Year-month and year kept as strings, like time_yearmonth and str_year above.
        /// </summary>
        public string time_created_yearmonth { get; set; }

        public string time_created_year { get; set; }

        /// <summary>
        /// time_first_scheme is a DateTime? while time_first_scheme_date is a string, and the class
        /// does not keep the two consistent.
        /// </summary>
        public DateTime? time_first_scheme { get; set; }

        public string time_first_scheme_date { get; set; }

        public string str_external_system { get; set; }

        public string str_buyername_actual { get; set; }

        public string str_buyerphone_actual { get; set; }

        /// <summary>
        /// Besides id, the only non-nullable int, so an instance without a value reads 0 and unset
        /// cannot be told apart from 0.
        /// </summary>
        public int int_hassplitreference { get; set; }
    }
}
