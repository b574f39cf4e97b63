/*
 * EF entity describing a property definition: its name and display name, the table and field it
 * covers, a field type as text, parameter strings and a sort order.
 */
namespace ZalsaLio.EntityFramework
{
    public class object_property
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_displayname { get; set; }
        public string str_table { get; set; }
        public string str_field { get; set; }
        public string str_fieldtype { get; set; }
        public string str_parameterdefinition { get; set; }
        public string str_propertyparameter { get; set; }
        public int? int_propertysort { get; set; }
    }
}
