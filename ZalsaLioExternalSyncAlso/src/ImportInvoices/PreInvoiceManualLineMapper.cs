/*
 * Converts an invoice line model into a stored PreInvoiceLineManual entity, built through
 * PreInvoiceLineManual.Create with the salesman and filled in the callback.
 */
using System;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Melroro;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices
{
    public class PreInvoiceManualLineMapper
    {
        public static PreInvoiceLineManual Map(PreInvoiceLineManualModel model, Salesman salesman )
        {
            return PreInvoiceLineManual.Create(
                salesman,
                p =>
                {
                    // The sale price starts at 0 and only the purchase price is copied; Importer
                    // requests a price update for these lines after saving them.
                    p.dec_price = 0;
                    p.dec_pricebuy = model.PriceBuy;
                    p.time_end = model.End;
                    p.time_start = model.Start;
                    p.time_created = model.Created;
                    p.str_name = model.Name;
                    p.str_article_no = model.ArticleNo;
                    p.int_workorder = model.WorkorderId;
                    p.dec_quantity = model.Quantity;
                    p.str_unit = model.UnitModel.Name;
                    p.int_unit = model.UnitModel.No;
                    // Convert.ToInt32 turns NoCost into an int; for a bool that is 1 or 0.
                    p.int_nocost = Convert.ToInt32(model.NoCost);
                    p.int_producttype = 2;
                    p.int_summaryextra = 0;
                    p.dec_discount = 0;
                    p.int_flags = 0;
                    p.int_exclude = 0;
                    // The date column holds the start time's day as text in year-month-day form.
                    p.time_date = model.Start.ToString("yyyy-MM-dd");
                });
        }
    }
}
