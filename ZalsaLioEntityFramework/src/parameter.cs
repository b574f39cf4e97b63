/*
 * EF entity holding a string value for a table and field, scoped to a resource by type and id.
 */
namespace ZalsaLio.EntityFramework
{
    public class parameter
    {
        public int id { get; set; }
        public int? int_resourcetype { get; set; }
        public int? int_resource { get; set; }
        public string str_table { get; set; }
        public string str_field { get; set; }
        public string str_value { get; set; }
    }
}
