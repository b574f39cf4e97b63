/*
 * Stores one row joining int_supplierinvoice and str_supplier_number to the text values str_field
 * and str_ngram, plus nullable integer counters. It holds data only.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class supplierinvoice_gram
    {
        public int id { get; set; }
        public Nullable<int> int_supplierinvoice { get; set; }
        public string str_supplier_number { get; set; }
        public string str_field { get; set; }
        public string str_ngram { get; set; }
        public Nullable<int> int_processed { get; set; }
        public Nullable<int> int_n { get; set; }
        public Nullable<int> int_step { get; set; }
    }
}
