/*
 * A plain entity class for one imported_article_alias record that links customer and article
 * numbers as strings, mapped without attributes.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class imported_article_alias
    {
        public int id { get; set; }
        public Nullable<int> int_company { get; set; }
        public string str_customer_no { get; set; }
        public string str_article_no { get; set; }
        public string str_alias { get; set; }
        public Nullable<int> int_nodelete { get; set; }
    }
}
