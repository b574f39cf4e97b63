/*
 * An Entity Framework entity for one imported_article row, mapped by the Table attribute. No
 * property has a Column attribute, so each name must match its column exactly.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("imported_article")]
    public class ImportedArticle
    {
        public int id { get; set; }
        public string str_no { get; set; }
        /// <summary>
        /// Prices and VAT are nullable decimals, and C# arithmetic on them yields null when either
        /// operand is null. Callers must supply defaults before computing.
        /// </summary>
        public decimal? dec_pricebuy { get; set; }
        public string str_name { get; set; }
        public int? int_company { get; set; }
        public int? int_nodelete { get; set; }
        public Guid? guid_id { get; set; }
        public decimal? dec_vatpercent { get; set; }
        public string str_salesaccount { get; set; }
        public string str_constructionaccount { get; set; }
        public string str_euaccount { get; set; }
        public string str_euvataccount { get; set; }
        public string str_exportaccount { get; set; }
        public string str_purchaseaccount { get; set; }
        public string str_stockaccount { get; set; }
        public int? int_housework { get; set; }
        public int? int_houseworktype { get; set; }
    }
}
