/*
 * Maps time report line rows into plain results carrying quantities and an article number.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.EntityFramework;
using System;
using System.Linq.Expressions;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    public class TimeReportLineDtoResult : ITimeReportLineDtoResult
    {
        /// <summary>
        /// This is an expression rather than a delegate, so LINQ to Entities can translate it into
        /// the query's selected columns. A null quantity becomes 0, while a null tracking quantity
        /// stays null.
        /// </summary>
        public static Expression<Func<timereport_line, TimeReportLineDtoResult>> Projection
        {
            get
            {
                return x => new TimeReportLineDtoResult()
                {
                    Id = x.id,
                    ArticleNumber = x.str_article_no,
                    Quantity = x.dec_quantity ?? 0m,
                    TrackingQuantity = x.dec_trackingquantity
                };
            }
        }

        public int Id { get; set; }
        public string ArticleNumber { get; set; }
        public decimal Quantity { get; set; }
        public decimal? TrackingQuantity { get; set; }
    }
}
