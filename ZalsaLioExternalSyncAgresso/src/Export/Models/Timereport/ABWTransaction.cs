/*
 * Models the voucher XML as XmlSerializer types. An ABWTransaction root holds batch header values
 * and a list of Vouchers, and each Voucher holds its header fields and a list of Transactions.
 * Each Transaction carries an Amounts object and a GLAnalysis block of account, seven dimensions
 * and currency. Per-element attributes put the shared fields in the schema-library namespace, and
 * every other element takes the transaction namespace from its XmlType.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Agresso.Export.Models.Timereport
{
    /// <summary>
    /// The voucher file Export.TimeReport writes. Like Amounts, each type sits in the transaction
    /// namespace and the elements shared with other ABW schemas in the schema-library one.
    /// </summary>
    [XmlRoot(Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
    [XmlType(Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
    public class ABWTransaction
    {
        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Interface { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string BatchId { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string ReportClient { get; set; }

        /// <summary>
        /// XmlElement("Voucher") writes each list item as a repeated Voucher element directly under
        /// the root, with no wrapper element. The Transaction list on Voucher works the same way.
        /// </summary>
        [XmlElement("Voucher")]
        public List<Voucher> Voucher { get; set; } = new List<Voucher>();
    }

    [XmlType(Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
    public class Voucher
    {
        /// <summary>
        /// VoucherNo and Period are ints, so they are written even when 0, while the serializer
        /// leaves out string properties that are null.
        /// </summary>
        public int VoucherNo { get; set; }

        public string VoucherType { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string CompanyCode { get; set; }

        public int Period { get; set; }

        /// <summary>
        /// VoucherDate is a string, so the serializer writes whatever text the caller formatted and
        /// does not apply xs:date rules.
        /// </summary>
        public string VoucherDate { get; set; }

        [XmlElement("Transaction")]
        public List<Transaction> Transaction { get; set; } = new List<Transaction>();
    }

    [XmlType(Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
    public class Transaction
    {
        public string TransType { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Description { get; set; }

        public string Status { get; set; }

        public string TransDate { get; set; }

        /// <summary>
        /// Amounts and GLAnalysis start as new objects, so callers can set their fields without
        /// null checks, and both elements are written even when left unset.
        /// </summary>
        public Amounts Amounts { get; set; } = new Amounts();

        public GLAnalysis GLAnalysis { get; set; } = new GLAnalysis();

        public string ExternalRef { get; set; }
    }

    /// <summary>
    /// Every field here is in the schema-library namespace, while the GLAnalysis element itself
    /// takes the transaction namespace as a member of Transaction.
    /// </summary>
    [XmlType(Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
    public class GLAnalysis
    {
        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Account { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Dim1 { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Dim2 { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Dim3 { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Dim4 { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Dim5 { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Dim6 { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Dim7 { get; set; }

        [XmlElement(Namespace = "http://services.agresso.com/schema/ABWSchemaLib/2011/11/14")]
        public string Currency { get; set; }
    }

    /// <summary>
    /// Named by ApArInfo; Export.TimeReport sets neither, so it carries no fields.
    /// </summary>
    [XmlType(Namespace = "http://services.agresso.com/schema/ABWTransaction/2011/11/14")]
    public class SundryInfo { }
}
