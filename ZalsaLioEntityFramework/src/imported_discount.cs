/*
 * Holds one imported discount row as plain settable properties; only id is non-nullable, so every
 * other column, including the three amounts and the dates, may arrive empty.
 */
using System;

namespace ZalsaLio.EntityFramework;

/// <summary>
/// Table for importing data into the discounttable
/// </summary>
public class imported_discount
{
    public string str_article_no { get; set; }

    public string str_customer_no { get; set; }

    public decimal? dec_price { get; set; }

    public decimal? dec_discount { get; set; }

    public decimal? dec_coverage { get; set; }

    public int? int_company { get; set; }

    public int? int_nodelete { get; set; }

    public int id { get; set; }

    public Guid? guid_id { get; set; }

    public string str_pricelist { get; set; }

    /// <summary>
    /// date_start and date_end are independent nullable values, and nothing in this type checks
    /// that the start comes before the end.
    /// </summary>
    public DateTime? date_start { get; set; }

    public DateTime? date_end { get; set; }

    public DateTime? date_modified { get; set; }
}
