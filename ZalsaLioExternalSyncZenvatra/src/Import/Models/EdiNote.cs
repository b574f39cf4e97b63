/*
 * Plain data carriers for one parsed order confirmation and its lines, filled by EdiParser and
 * read by the import models.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.Models
{
    public class EdiNoteDto
    {
        public string Reference { get; set; }
        public string OrderMarking { get; set; }
        public DateTime? Date { get; set; }
        public string SupplierName { get; set; }
        public string OrderNumber { get; set; }
        public IEnumerable<EdiNoteLineDto> Lines { get; set; }
        public string CustomerNumber { get; set; }

        /// <summary>
        /// Non-nullable, so it reads 0 until a supplier number is assigned; EdiParser does not set
        /// it.
        /// </summary>
        public int SupplierNumber { get; set; }
    }

    public class EdiNoteLineDto
    {
        public string ArticleNo { get; set; }
        public string Name { get; set; }
        public decimal Quantity { get; set; }
        public decimal PriceBuy { get; set; }
        public string Unit { get; set; }
        /// <summary>
        /// Stays null for lines from EdiParser, which does not set it.
        /// </summary>
        public decimal? Discount { get; set; }
    }
}
