/*
 * An Entity Framework entity for one supplierinvoice_articleline row, with explicit Column
 * attributes that give each snake-case column a PascalCase property. Id and SupplierInvoiceId are
 * the only non-nullable members, so every loaded line carries an int_supplierinvoice value. All
 * amounts, quantities and percentages are nullable decimals.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("supplierinvoice_articleline")]
    public class SupplierInvoice_ArticleLine
    {
        [Column("id")]
        public int Id { get; set; }

        /// <summary>
        /// Not nullable, so a new line holds 0 here until a real invoice id is assigned. No
        /// navigation property is declared, so the link exists by value only.
        /// </summary>
        [Column("int_supplierinvoice")]
        public int SupplierInvoiceId { get; set; }

        /// <summary>
        /// LineNo is nullable, so ordering lines by it places null values according to the
        /// database's own rules.
        /// </summary>
        [Column("int_lineno")]
        public int? LineNo { get; set; }

        [Column("str_identifier")]
        public string Identifier { get; set; }

        [Column("str_note")]
        public string Note { get; set; }

        [Column("str_accounting_cost")]
        public string AccountingCost { get; set; }

        [Column("str_order_line_reference")]
        public string OrderLineReference { get; set; }

        [Column("str_item_name")]
        public string ItemName { get; set; }

        [Column("str_item_description")]
        public string ItemDescription { get; set; }

        [Column("str_standard_item_identification")]
        public string StandardItemIdentification { get; set; }

        [Column("str_buyers_item_identification")]
        public string BuyersItemIdentification { get; set; }

        [Column("str_sellers_item_identification")]
        public string SellersItemIdentification { get; set; }

        [Column("dec_item_price")]
        public decimal? ItemPrice { get; set; }

        [Column("dec_item_base_quantity")]
        public decimal? ItemBaseQuantity { get; set; }

        [Column("dec_quantity")]
        public decimal? Quantity { get; set; }

        [Column("dec_amount_without_vat")]
        public decimal? AmountWithoutVat { get; set; }

        [Column("dec_vat_percentage")]
        public decimal? VatPercentage { get; set; }

        [Column("str_unit_code")]
        public string UnitCode { get; set; }

        [Column("time_created")]
        public DateTime? Created { get; set; }

        [Column("time_modified")]
        public DateTime? Modified { get; set; }
    }
}
