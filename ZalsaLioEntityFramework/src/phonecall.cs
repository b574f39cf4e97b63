/*
 * EF entity mapped to the phonecall table, with a number, callback URL, response data, parent and
 * salesman.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("phonecall")]
    public class phonecall
    {
        public int id { get; set; }
        public string str_number { get; set; }
        public string str_responsedata { get; set; }
        public string str_callbackurl { get; set; }
        public int? int_parent { get; set; }
        public int? int_salesman { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        /// <summary>
        /// time_executeafter and time_executed are nullable, and this class sets neither of them.
        /// </summary>
        public DateTime? time_executeafter { get; set; }
        public DateTime? time_executed { get; set; }
    }
}
