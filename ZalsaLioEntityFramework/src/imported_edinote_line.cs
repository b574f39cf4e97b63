/*
 * Holds one imported delivery-note line as plain settable properties; only id is non-nullable.
 */
using System;

namespace ZalsaLio.EntityFramework;

/// <summary>
/// Table for importing data into table t_edinote_line (supplier delivery)
/// </summary>
public class imported_edinote_line
{
    public int id { get; set; }
    public int? int_edinote { get; set; }
    public string str_article_no { get; set; }
    public string str_name { get; set; }
    /// <summary>
    /// No line total is stored, so a consumer multiplies quantity by buy price itself, for example
    /// 3 × 12.50 = 37.50, and has to decide what a null in either means.
    /// </summary>
    public decimal? dec_quantity { get; set; }
    public decimal? dec_pricebuy { get; set; }
    public string str_unit { get; set; }
    public int? int_exclude { get; set; }
    public int? int_nocost { get; set; }
    public decimal? dec_discount { get; set; }
    public int? int_summaryextra { get; set; }
    public decimal? dec_price { get; set; }
    public decimal? dec_invoicequantity { get; set; }
    public DateTime? time_created { get; set; }
    public DateTime? time_modified { get; set; }
}
