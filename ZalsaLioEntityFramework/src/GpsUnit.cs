/*
 * An Entity Framework entity for one row of the gpsunit table; it has no behavior, and EF fills
 * and saves its properties. Snake-case properties map to columns of the same name by convention,
 * while Indexation and IndexationStartDate are renamed through Column attributes. Nullable value
 * types allow SQL NULL in those columns, and the string properties accept null as well.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Fixes the table name, so renaming the class leaves the mapping intact; without it the name
    /// would come from conventions or context configuration.
    /// </summary>
    [Table("gpsunit")]
    public class GpsUnit
    {
        /// <summary>
        /// The only non-nullable property in the class; because it is named id, EF's Id naming
        /// convention picks it up as the primary key.
        /// </summary>
        public int id { get; set; }
        public string str_imei { get; set; }
        public string str_mobile { get; set; }
        public string str_sim { get; set; }
        public string str_firmware { get; set; }
        public Nullable<int> int_company { get; set; }
        public string str_comment { get; set; }
        public Nullable<int> int_status { get; set; }
        public Nullable<int> int_deleted { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public Nullable<decimal> dec_latitude { get; set; }
        public Nullable<decimal> dec_longitude { get; set; }
        public Nullable<System.DateTime> time_timestamp { get; set; }
        public Nullable<decimal> dec_heading { get; set; }
        public Nullable<decimal> dec_speed { get; set; }
        public Nullable<int> int_flags { get; set; }
        public Nullable<System.DateTime> time_received { get; set; }
        public Nullable<int> int_satellites { get; set; }
        public Nullable<int> int_gsmsignal { get; set; }
        public Nullable<int> int_voltage { get; set; }
        public Nullable<int> int_minsatellites { get; set; }
        public Nullable<int> int_avgsatellites { get; set; }
        public Nullable<int> int_maxsatellites { get; set; }
        public Nullable<int> int_mingsmsignal { get; set; }
        public Nullable<int> int_avggsmsignal { get; set; }
        public Nullable<int> int_maxgsmsignal { get; set; }
        public Nullable<int> int_minvoltage { get; set; }
        public Nullable<int> int_avgvoltage { get; set; }
        public Nullable<int> int_maxvoltage { get; set; }
        public Nullable<System.DateTime> time_lastflankignitionoff { get; set; }
        public Nullable<int> int_lastignitionoffvoltage { get; set; }
        public Nullable<System.DateTime> time_lastzerovoltage { get; set; }
        public Nullable<int> int_operator { get; set; }
        /// <summary>
        /// Held as a string rather than a DateTime, as are the contract start and end,
        /// invoiced-until, start-fee-invoiced and indexation-start values. EF therefore does no
        /// date conversion, and callers must parse and format the text themselves.
        /// </summary>
        public string time_sent { get; set; }
        public Nullable<int> int_installer { get; set; }
        public Nullable<int> int_model { get; set; }
        public string time_contract_start { get; set; }
        public string time_contract_end { get; set; }
        public Nullable<int> int_monthly_fee { get; set; }
        public Nullable<int> int_invoice_interval_months { get; set; }
        public string time_invoiced_until { get; set; }
        public Nullable<int> int_workorder_invoice { get; set; }
        public Nullable<int> int_invoice_offset { get; set; }
        public Nullable<int> int_contract_months { get; set; }
        public Nullable<int> int_server { get; set; }
        public string str_login { get; set; }
        public string str_password { get; set; }
        public Nullable<System.DateTime> time_firmware { get; set; }
        public Nullable<int> int_start_fee { get; set; }
        public string time_start_fee_invoiced { get; set; }
        public Nullable<int> int_start_fee_preinvoice { get; set; }
        public Nullable<int> int_workorder_installation { get; set; }
        public Nullable<decimal> dec_temperature { get; set; }
        public Nullable<int> int_received_server { get; set; }
        public Nullable<int> int_reseller { get; set; }
        public string str_name { get; set; }
        public string str_icon { get; set; }
        /// <summary>
        /// The C# name differs from the column, so LINQ queries must use Indexation while raw SQL
        /// must use int_indexation.
        /// </summary>
        [Column("int_indexation")]
        public int? Indexation { get; set; }

        /// <summary>
        /// StringLength(10) caps the value at ten characters for EF validation and column sizing,
        /// where the EF version in use applies them.
        /// </summary>
        [Column("time_indexation_start")]
        [StringLength(10)]
        public string IndexationStartDate { get; set; }
    }
}
