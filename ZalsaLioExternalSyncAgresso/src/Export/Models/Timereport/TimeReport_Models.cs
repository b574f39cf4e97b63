/*
 * Declares XML-serializable classes for the Amounts block and the ApArInfo block of a transaction
 * in the ABWTransaction schema. Each property maps to an element by name and by one of two schema
 * namespaces, ABWTransaction or ABWSchemaLib, chosen per element rather than per class. Nullable
 * numeric properties are paired with ShouldSerialize methods that XmlSerializer calls while
 * writing, so such an element appears only when its value was set. ApArInfo also nests a
 * SundryInfo element.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Agresso.Export.Models.Timereport
{
    /// <summary>
    /// The type itself is in the ABWTransaction namespace, but Amount and CurrAmount below are
    /// written in the ABWSchemaLib namespace. Each element's own Namespace decides its prefix, so
    /// moving a property between schemas means changing only that attribute.
    /// </summary>
    [XmlType(Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
    public class Amounts
    {
        /// <summary>
        /// Nullable so that an unset flag produces no element at all.
        /// </summary>
        [XmlElement(ElementName = "DcFlag",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public short? DcFlag { get; set; }

        [XmlElement(ElementName = "Amount",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public decimal? Amount { get; set; }

        [XmlElement(ElementName = "CurrAmount",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public decimal? CurrAmount { get; set; }

        /// <summary>
        /// Number1 is an int while Value1 holds a decimal, so a fractional quantity fits only
        /// Value1. Whatever is put into Number1 must already be whole.
        /// </summary>
        [XmlElement(ElementName = "Number1",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public int? Number1 { get; set; }

        [XmlElement(ElementName = "Value1",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public decimal? Value1 { get; set; }

        [XmlElement(ElementName = "Value2",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public decimal? Value2 { get; set; }

        [XmlElement(ElementName = "Value3",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public decimal? Value3 { get; set; }

        /// <summary>
        /// XmlSerializer looks for a public bool ShouldSerialize&lt;Property&gt;() method and skips
        /// the element when it returns false. Every such method here returns HasValue, so a null
        /// value leaves the element out entirely. Renaming a property without renaming its method
        /// breaks this pairing without any error.
        /// </summary>
        public bool ShouldSerializeDcFlag()
        {
            return DcFlag.HasValue;
        }

        public bool ShouldSerializeAmount()
        {
            return Amount.HasValue;
        }

        public bool ShouldSerializeCurrAmount()
        {
            return CurrAmount.HasValue;
        }

        public bool ShouldSerializeNumber1()
        {
            return Number1.HasValue;
        }

        public bool ShouldSerializeValue1()
        {
            return Value1.HasValue;
        }

        public bool ShouldSerializeValue2()
        {
            return Value2.HasValue;
        }

        public bool ShouldSerializeValue3()
        {
            return Value3.HasValue;
        }
    }

    /// <summary>
    /// Holds the ApAr details of a transaction. As in Amounts, the namespace is chosen per element.
    /// </summary>
    [XmlType(Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
    public class ApArInfo
    {
        /// <summary>
        /// String properties need no ShouldSerialize method because XmlSerializer omits an element
        /// whose reference is null. An empty string is still written as an empty element.
        /// </summary>
        [XmlElement(ElementName = "ApArType",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string ApArType { get; set; }

        [XmlElement(ElementName = "ApArNo",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string ApArNo { get; set; }

        [XmlElement(ElementName = "FactorShort",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string FactorShort { get; set; }

        [XmlElement(ElementName = "InvoiceNo",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string InvoiceNo { get; set; }

        [XmlElement(ElementName = "Responsible",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Responsible { get; set; }

        /// <summary>
        /// Dates are plain strings and are written exactly as the caller set them. No date
        /// formatting or checking happens in this class.
        /// </summary>
        [XmlElement(ElementName = "DueDate",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string DueDate { get; set; }

        [XmlElement(ElementName = "DiscDate",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string DiscDate { get; set; }

        [XmlElement(ElementName = "Discount",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public decimal? Discount { get; set; }

        [XmlElement(ElementName = "BacsId",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string BacsId { get; set; }

        [XmlElement(ElementName = "PayMethod",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string PayMethod { get; set; }

        [XmlElement(ElementName = "PayFlag",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public short? PayFlag { get; set; }

        [XmlElement(ElementName = "CurrLicense",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string CurrLicense { get; set; }

        [XmlElement(ElementName = "VoucherRef",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public long? VoucherRef { get; set; }

        [XmlElement(ElementName = "SequenceNo",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public int? SequenceNo { get; set; }

        [XmlElement(ElementName = "ArriveId",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public long? ArriveId { get; set; }

        [XmlElement(ElementName = "Commitment",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string Commitment { get; set; }

        [XmlElement(ElementName = "OrderNo",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public long? OrderNo { get; set; }

        [XmlElement(ElementName = "IntruleId",
            Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string IntruleId { get; set; }

        [XmlElement(ElementName = "PayTemplate",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string PayTemplate { get; set; }

        /// <summary>
        /// A null SundryInfo is omitted just like the strings. When it is set, its own properties
        /// are serialized as a nested element.
        /// </summary>
        [XmlElement(ElementName = "SundryInfo",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public SundryInfo SundryInfo { get; set; }

        [XmlElement(ElementName = "OrigReference",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public int? OrigReference { get; set; }

        [XmlElement(ElementName = "ArrivalDate",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string ArrivalDate { get; set; }

        [XmlElement(ElementName = "PayCurrency",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string PayCurrency { get; set; }

        [XmlElement(ElementName = "ComplaintCode",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string ComplaintCode { get; set; }

        [XmlElement(ElementName = "ComplaintDate",
            Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
        public string ComplaintDate { get; set; }

        /// <summary>
        /// Only the seven nullable value-type properties have a ShouldSerialize method: Discount,
        /// PayFlag, VoucherRef, SequenceNo, ArriveId, OrderNo and OrigReference. Each method
        /// returns HasValue.
        /// </summary>
        public bool ShouldSerializeDiscount()
        {
            return Discount.HasValue;
        }

        public bool ShouldSerializePayFlag()
        {
            return PayFlag.HasValue;
        }

        public bool ShouldSerializeVoucherRef()
        {
            return VoucherRef.HasValue;
        }

        public bool ShouldSerializeSequenceNo()
        {
            return SequenceNo.HasValue;
        }

        public bool ShouldSerializeArriveId()
        {
            return ArriveId.HasValue;
        }

        public bool ShouldSerializeOrderNo()
        {
            return OrderNo.HasValue;
        }

        public bool ShouldSerializeOrigReference()
        {
            return OrigReference.HasValue;
        }
    }
}
