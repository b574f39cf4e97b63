/*
 * Object tree that XmlSerializer turns into the order document: the root holds one Order, whose
 * Header, Details and Summary hold the seller, buyer, lines and total. Each class repeats the same
 * namespace constant so no element falls back to the empty namespace. The ShouldSerialize methods
 * follow the serializer's naming convention: when one returns false, its element is left out.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Agresso.Export.Models.Invoice
{
    /// <summary>
    /// The ABWOrder file ("LG04") Export.Invoice writes. Every element sits in the ABWOrder
    /// namespace; the parts Export.Invoice fills are created with their parent.
    /// </summary>
    [XmlRoot(Namespace = Ns.Order)]
    [XmlType(Namespace = Ns.Order)]
    public class ABWOrder
    {
        /// <summary>
        /// Export.Invoice needs this initializer because its nested initializer Order = { ... }
        /// assigns into this existing instance and would throw if it were null.
        /// </summary>
        public Order Order { get; set; } = new Order();
    }

    static class Ns
    {
        /// <summary>
        /// A const, because attribute arguments must be compile-time constants.
        /// </summary>
        public const string Order = "http://services.agresso.com/schema/ABWOrder/2011/11/14";
    }

    [XmlType(Namespace = Ns.Order)]
    public class Order
    {
        public long? OrderNo { get; set; }
        public string TransType { get; set; }
        public string VoucherType { get; set; }
        public int? Period { get; set; }
        public Header Header { get; set; } = new Header();
        public Details Details { get; set; } = new Details();
        public Summary Summary { get; set; } = new Summary();

        // As in the time report models, unset numbers are left out rather than written as xsi:nil.
        public bool ShouldSerializePeriod() => Period.HasValue;
    }

    [XmlType(Namespace = Ns.Order)]
    public class Header
    {
        public string OrderType { get; set; }
        public string Status { get; set; }
        public string InvoiceControl { get; set; }
        public string ExtOrderRef { get; set; }
        public string ExtOrderId { get; set; }
        /// <summary>
        /// A null string is omitted, while the empty string Export.Invoice sets writes an empty
        /// HeaderText element.
        /// </summary>
        public string HeaderText { get; set; }
        public string Currency { get; set; }
        public string ClientRef { get; set; }
        public Seller Seller { get; set; } = new Seller();
        public Buyer Buyer { get; set; } = new Buyer();
        /// <summary>
        /// Created empty, so an empty ShipTo element is written unless the property is set to null,
        /// as Export.Invoice does.
        /// </summary>
        public ShipTo ShipTo { get; set; } = new ShipTo();
    }

    [XmlType(Namespace = Ns.Order)]
    public class Seller
    {
        public string Name { get; set; }
        public SellerReferences SellerReferences { get; set; } = new SellerReferences();
    }

    [XmlType(Namespace = Ns.Order)]
    public class SellerReferences
    {
        public string Responsible { get; set; }
        public string SalesMan { get; set; }
    }

    [XmlType(Namespace = Ns.Order)]
    public class Buyer
    {
        public string Name { get; set; }
        public string CompRegNo { get; set; }
        public string BuyerNo { get; set; }
        public BuyerReferences BuyerReferences { get; set; } = new BuyerReferences();
    }

    [XmlType(Namespace = Ns.Order)]
    public class BuyerReferences
    {
        public string Accountable { get; set; }
    }

    [XmlType(Namespace = Ns.Order)]
    public class ShipTo { }

    [XmlType(Namespace = Ns.Order)]
    public class Details
    {
        /// <summary>
        /// XmlElement unwraps the list, so each line is a Detail element directly under Details,
        /// and with no lines Details is written empty.
        /// </summary>
        [XmlElement("Detail")]
        public List<Detail> Detail { get; set; } = new List<Detail>();
    }

    [XmlType(Namespace = Ns.Order)]
    public class Detail
    {
        public int LineNo { get; set; }
        public string Status { get; set; }
        public string BuyerProductCode { get; set; }
        public string BuyerProductDescr { get; set; }
        public string UnitCode { get; set; }
        public float? Quantity { get; set; }
        public decimal? Price { get; set; }
        public float? DiscountPct { get; set; }
        public decimal? LineTotal { get; set; }
        [XmlElement("ProductSpecification")]
        public List<ProductSpecification> ProductSpecification { get; set; } = new List<ProductSpecification>();
        public DetailInfo DetailInfo { get; set; } = new DetailInfo();

        /// <summary>
        /// Text details from Export.Invoice set Quantity 1 and Price 0, so these elements appear
        /// for them, while an article row without a price loses only its Price element.
        /// </summary>
        public bool ShouldSerializeQuantity() => Quantity.HasValue;
        public bool ShouldSerializePrice() => Price.HasValue;
        public bool ShouldSerializeDiscountPct() => DiscountPct.HasValue;
        public bool ShouldSerializeLineTotal() => LineTotal.HasValue;
    }

    [XmlType(Namespace = Ns.Order)]
    public class ProductSpecification
    {
        public int SeqNo { get; set; }
        public string Info { get; set; }
    }

    [XmlType(Namespace = Ns.Order)]
    public class DetailInfo
    {
        public int? UseLineTotal { get; set; }
        public string TaxCode { get; set; }
        public string TaxSystem { get; set; }
        /// <summary>
        /// Repeated ReferenceCode elements, one per mapped code, each with a Code and a Value
        /// child, and none when the mapping yields nothing.
        /// </summary>
        [XmlElement("ReferenceCode")]
        public List<ReferenceCode> ReferenceCode { get; set; } = new List<ReferenceCode>();

        /// <summary>
        /// UseLineTotal is set only on article details, so text details carry no UseLineTotal
        /// element.
        /// </summary>
        public bool ShouldSerializeUseLineTotal() => UseLineTotal.HasValue;
    }

    [XmlType(Namespace = Ns.Order)]
    public class ReferenceCode
    {
        public string Code { get; set; }
        public string Value { get; set; }
    }

    [XmlType(Namespace = Ns.Order)]
    public class Summary
    {
        /// <summary>
        /// Not nullable, so it is always written, as 0 when no detail has a LineTotal.
        /// </summary>
        public decimal TotalExclTax { get; set; }
    }
}
