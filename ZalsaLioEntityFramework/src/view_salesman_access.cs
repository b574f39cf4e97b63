/*
 * Pairs a non-nullable salesman id with an access name string.
 */
namespace ZalsaLio.EntityFramework
{
    public class view_salesman_access
    {
        public int int_salesman { get; set; }
        public string str_access_name { get; set; }
    }
}
