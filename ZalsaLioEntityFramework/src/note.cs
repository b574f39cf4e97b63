/*
 * EF entity for a note tied to a tab and a client, with status, index and content.
 */
namespace ZalsaLio.EntityFramework
{
    public class note
    {
        public int id { get; set; }
        public int? int_tab { get; set; }
        public int? int_client { get; set; }
        /// <summary>
        /// time_date and str_monthdate are strings, so any ordering on them is textual.
        /// </summary>
        public string time_date { get; set; }
        public int? int_status { get; set; }
        public int? int_deleted { get; set; }
        public string str_content { get; set; }
        public int? int_index { get; set; }
        public string str_monthdate { get; set; }
        public int? int_nextattester { get; set; }
    }
}
