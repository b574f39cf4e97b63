/*
 * Maps a service row with name, version, type and update columns; only id is non-nullable, so
 * every other field may be null.
 */
namespace ZalsaLio.EntityFramework
{
    public class service
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_version { get; set; }
        public string str_type { get; set; }
        public int? int_group { get; set; }
        public int? int_update { get; set; }
        public System.DateTime? time_update { get; set; }
    }
}
