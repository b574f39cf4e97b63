/*
 * EF entity storing a string value for a metadata configuration on a resource identified by type
 * and id.
 */
namespace ZalsaLio.EntityFramework
{
    public class metadata
    {
        public int id { get; set; }
        public int? int_metadata_config { get; set; }
        public int? int_resourcetype { get; set; }
        public int? int_resource { get; set; }
        public string str_value { get; set; }
    }
}
