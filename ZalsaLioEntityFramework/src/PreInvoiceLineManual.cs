/*
 * Builds manual pre-invoice lines for the preinvoice_line_manual table. The parameterless
 * constructor is private, so outside code creates lines through the internal Workorder constructor
 * or one of the two Create factories. Each of these fills in defaults, and each factory then runs
 * an optional callback last, so the callback's assignments win. SetArticle afterwards copies
 * article details onto an existing line. Property names are the column names, because no Column
 * attributes are used.
 */
using ZalsaLio.EntityFramework.Queries;
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("preinvoice_line_manual")]
    public class PreInvoiceLineManual
    {
        /// <summary>
        /// Private so EF can still materialize rows while callers go through the constructor taking
        /// a work order or the factories.
        /// </summary>
        private PreInvoiceLineManual()
        {
        }

        public int id { get; set; }
        public int? int_workorder { get; set; }
        public string time_date { get; set; }
        public string str_article_no { get; set; }
        public string str_name { get; set; }
        public decimal? dec_quantity { get; set; }
        public int? int_unit { get; set; }
        public string str_unit { get; set; }
        public decimal? dec_price { get; set; }
        public decimal? dec_pricebuy { get; set; }
        public int? int_producttype { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public string str_imported_articleno { get; set; }
        public string str_imported_name { get; set; }
        public int? int_nocost { get; set; }
        public int? int_summaryextra { get; set; }
        public decimal? dec_discount { get; set; }
        public int? int_calculus { get; set; }
        public int? int_project0 { get; set; }
        public int? int_project1 { get; set; }
        public int? int_project2 { get; set; }
        public int? int_supplier { get; set; }
        public int? int_imported_edinote { get; set; }
        public int? int_flags { get; set; }
        public int? int_exclude { get; set; }
        public int? int_salesman { get; set; }
        public DateTime? time_start { get; set; }
        public DateTime? time_end { get; set; }
        public int? int_nodate { get; set; }

        /// <summary>
        /// Copies the work order's id, its three project ids and its salesman, sets the four flag
        /// fields to 0 and stamps both times with local DateTime.Now. The two Now calls can differ
        /// by a few ticks. workorder is dereferenced, so it must not be null.
        /// </summary>
        internal PreInvoiceLineManual(Workorder workorder)
        {
            int_workorder = workorder.Id;
            int_project0 = workorder.Project0;
            int_project1 = workorder.Project1;
            int_project2 = workorder.Project2;
            int_salesman = workorder.SalesmanId;
            int_exclude = 0;
            int_flags = 0;
            int_nocost = 0;
            int_summaryextra = 0;
            time_created = DateTime.Now;
            time_modified = DateTime.Now;
        }

        /// <summary>
        /// A null article sets every field below to null, because each read uses ?.; quantity,
        /// discount and the dates are left untouched.
        /// </summary>
        public void SetArticle(PreInvoiceLineManualArticleDtoResult article)
        {
            str_name = article?.Name;
            str_article_no = article?.ArticleNo;

            int_supplier = article?.Supplier;
            int_unit = article?.Unit;
            str_unit = article?.UnitName;
            dec_pricebuy = article?.PriceBuy;

            dec_price = article?.Price;

            str_imported_articleno = article?.ImportedArticleNo;
            str_imported_name = article?.ImportedName;
            int_producttype = article?.ProductType;
        }

        /// <summary>
        /// Sets only int_salesman and time_modified, so time_created stays null unless the callback
        /// sets it, and a null salesman gives a null int_salesman. Example: a salesman with id 7
        /// and callback l =&gt; l.dec_quantity = 2 yield int_salesman 7 and dec_quantity 2.
        /// </summary>
        public static PreInvoiceLineManual Create(Salesman salesman, Action<PreInvoiceLineManual> properties = null)
        {
            var i = new PreInvoiceLineManual {
                int_salesman = salesman?.id,
                time_modified = DateTime.Now,
            };
            properties?.Invoke(i);
            return i;
        }

        /// <summary>
        /// Unlike the Workorder constructor, this copies no project ids and sets no flags.
        /// workorder must not be null; article and defaultUnit may be null.
        /// </summary>
        public static PreInvoiceLineManual Create(Workorder workorder, article article,
            object_value defaultUnit,
            Action<PreInvoiceLineManual> properties = null)
        {
            var i = new PreInvoiceLineManual {
                int_workorder = workorder.Id,
                str_unit = defaultUnit?.str_name,
                int_supplier = article?.int_supplier,
                int_salesman = workorder.SalesmanId,

                time_created = DateTime.Now,
                time_modified = DateTime.Now,
            };
            properties?.Invoke(i);
            return i;
        }
    }
}
