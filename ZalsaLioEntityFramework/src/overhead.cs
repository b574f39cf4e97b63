/*
 * EF entity for an overhead item with name, price, sort order and company. Items can nest through
 * int_parent.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class overhead
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public int? int_parent { get; set; }
        public int? int_sort { get; set; }
        public decimal? dec_price { get; set; }
        public int? int_company { get; set; }
        public int? int_deleted { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
    }
}
