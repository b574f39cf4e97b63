/*
 * Maps an sms row holding the message, number, sender, status and callback URL; int_sms_id and
 * int_sms_type are non-nullable, so every row needs both.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class sms
    {
        public int int_sms_id { get; set; }

        public string str_sms_status { get; set; }

        public string str_sms_message { get; set; }

        public string str_sms_number { get; set; }

        public string str_sms_notes { get; set; }

        public DateTime? tim_sms_created { get; set; }

        public DateTime? tim_sms_executed { get; set; }

        public int int_sms_type { get; set; }

        public string str_sms_from { get; set; }

        public string str_callbackurl { get; set; }
    }
}
