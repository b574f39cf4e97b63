/*
 * EF entity for a keycard row. It holds the card number, tag number and name, and links to an
 * office, a company, three projects, a vehicle, a category, a cabinet and a position. It also
 * carries out and in message texts.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class keycard
    {
        public int id { get; set; }
        public string str_no { get; set; }
        public string str_tagno { get; set; }
        public int? int_keytype { get; set; }
        public string str_name { get; set; }
        public int? int_creator { get; set; }
        public string str_description { get; set; }
        public int? int_office { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        /// <summary>
        /// int_deleted and int_discontinued are integer columns rather than bools, so they are
        /// stored and compared as numbers.
        /// </summary>
        public int? int_deleted { get; set; }
        public string str_location { get; set; }
        public int? int_project0 { get; set; }
        public int? int_project1 { get; set; }
        public int? int_project2 { get; set; }
        public int? int_discontinued { get; set; }
        public int? int_company { get; set; }
        public int? int_vehicle { get; set; }
        public int? int_orderdue { get; set; }
        public int? int_category { get; set; }
        public int? int_cabinet { get; set; }
        public int? int_position { get; set; }
        public string str_outmessage { get; set; }
        public string str_inmessage { get; set; }
    }
}
