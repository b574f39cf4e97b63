/*
 * EF entity for a keycard hand-out: the issuer and receiver with a phone number, the returned-to
 * id, salesman and work order links, a due time and two signature strings.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class keycardorder
    {
        public int id { get; set; }
        public int? int_keycard { get; set; }
        public int? int_returnedto { get; set; }
        public int? int_issuer { get; set; }
        public string str_receiver { get; set; }
        public string str_receiverphone { get; set; }
        public DateTime? time_out { get; set; }
        /// <summary>
        /// time_out is a DateTime? but time_in is a string, so the two cannot be compared without
        /// parsing.
        /// </summary>
        public string time_in { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public int? int_salesman { get; set; }
        public int? int_workorder { get; set; }
        public DateTime? time_due { get; set; }
        public string bin_signature { get; set; }
        public string bin_signdata { get; set; }
    }
}
