/*
 * Pairs a supplier id and an index string with two nullable integers, int_n and int_step, as data
 * only.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class supplierinvoice_model
    {
        public int id { get; set; }
        public string str_supplier_id { get; set; }
        public string str_index { get; set; }
        public Nullable<int> int_n { get; set; }
        public Nullable<int> int_step { get; set; }
    }
}
