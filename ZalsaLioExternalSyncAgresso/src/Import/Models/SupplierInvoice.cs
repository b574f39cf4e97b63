using System;
using System.Xml.Serialization;
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    ///// <summary>
    ///// Supplier invoice.
    ///// Web service view: MelroroVIntSupplierInvoice
    ///// </summary>
    [XmlRoot(ElementName = "AgressoQE")]
    public class SupplierInvoice
    {
        /// <summary>
        /// Identity column for Document Number. When a document is collected from Agresso a unique Document Number is issued. If the document is changed in Agresso the documentno (autoincrement) will be incremented for the document affected. The updated document can then be fetched separatly. Data type: INT IDENTITY SEED 1 INCREMENT 1
        /// </summary>
        [XmlElement(ElementName = "_recno")]
        public string _recno { get; set; }

        /// <summary>
        /// _section has no summary. Like the other string fields, it is taken as is, with no
        /// parsing or length check. Number-like values such as _recno and Voucher_no stay text.
        /// </summary>
        [XmlElement(ElementName = "_section")]
        public string _section { get; set; }

        /// <summary>
        /// Unique person company ID prefix. If standard - concatenate tab with the account, e.g. 30071100001011607118 and _section 1000. Otherwise concatenate tab with & and then with _section which will be equal to the property from global lookup might be one of the following values : [AP_ID_PERSONNO, AP_ID_INVNO, AP_ID_CUSTNO, AP_ID_FILENO, AP_ID_PROJECT, AP_ID_FOLLOWUP] and then concatenate with the account, e.g. 3007&AP_ID_PERSONNO110001011608118 and _section 1000. Otherwise external/unique company id used to map with an apar_id, e.g. 3007XTD605337 . Data type: VARCHAR(48)
        /// </summary>
        [XmlElement(ElementName = "tab")]
        public string Tab { get; set; }

        /// <summary>
        /// The person number which refers to the company and the document concerns. May have the values listed in the Global lookup AP_ACCOUNT. Data type: CHAR(20)
        /// </summary>
        [XmlElement(ElementName = "account")]
        public string Account { get; set; }

        /// <summary>
        /// Deprecated should not be used if value is null. Currency of the transaction concerning paid amount. Data type: CHAR(3)
        /// </summary>
        [XmlElement(ElementName = "pay_currency")]
        public string Pay_currency { get; set; }

        /// <summary>
        /// Deprecated should not be used if value is null. Secondary transaction currency (paid). A value will be entered here if the invoice is entered in a third currency. Data type: CHAR(3)
        /// </summary>
        [XmlElement(ElementName = "pay_currency2")]
        public string Pay_currency2 {get;set;}

        /// <summary>
        /// Unique API identifyer for a supplier, debitor or ledger account.
        /// </summary>
        [XmlElement(ElementName = "apar_id")]
        public string Apar_id {get;set;}

        /// <summary>
        /// Optional analysis value. May have the values failing as valid for entire Agresso manipulation but are used in the interface for subsequent Agresso manipulation. Data type: CHAR(1)
        /// </summary>
        [XmlElement(ElementName = "apar_type")]
        public string Apar_type {get;set;}

        /// <summary>
        /// when Agresso_id = 1, We look for an exact match, meaning the value in the Agresso field will be the value we import. Otherwise, when Agresso_id != 1, we look for a company *containing* the value 
        /// </summary>
        [XmlElement(ElementName = "att_1_id")]
        public string Att_1_id {get;set;}

        /// <summary>
        /// Unique ID for a freight collection service, or other services. Data type: VARCHAR(17)
        /// </summary>
        [XmlElement(ElementName = "att_2_id")]
        public string Att_2_id {get;set;}

        /// <summary>
        /// Unique ID of the item in the Agresso fixed asset module. Data type: VARCHAR(26)
        /// </summary>
        [XmlElement(ElementName = "att_3_id")]
        public string Att_3_id {get;set;}

        /// <summary>
        /// Unique ID of the item in the Agresso project accounting module. Data type: VARCHAR(17)
        /// </summary>
        [XmlElement(ElementName = "att_4_id")]
        public string Att_4_id {get;set;}

        /// <summary>
        /// Company handling information. Data type: VARCHAR(20)
        /// </summary>
        [XmlElement(ElementName = "att_5_id")]
        public string Att_5_id {get;set;}

        /// <summary>
        /// Optional additional value. Data type: VARCHAR(20)
        /// </summary>
        [XmlElement(ElementName = "att_6_id")]
        public string Att_6_id {get;set;}

        /// <summary>
        /// Optional additional value. Data type: VARCHAR(20)
        /// </summary>
        [XmlElement(ElementName = "att_7_id")]
        public string Att_7_id {get;set;}

        /// <summary>
        /// Amount of the transaction in the personal ID or custom code or invoice currency. Data type: NUMERIC(20,4)
        /// </summary>
        [XmlElement(ElementName = "cur_amount")]
        public string Cur_amount {get;set;}

        /// <summary>
        /// The currency of the transaction (para.agr.kurs). Data type: CHAR(3)
        /// </summary>
        [XmlElement(ElementName = "currency")]
        public string Currency {get;set;}

        /// <summary>
        /// Debit or credit flag. Is allways agresso credit. Data type: CHAR(1)
        /// </summary>
        [XmlElement(ElementName = "dc_flag")]
        public string Dc_flag {get;set;}

        /// <summary>
        /// Text describing the purpose or reason for the transaction. Data type: VARCHAR(100)
        /// </summary>
        [XmlElement(ElementName = "description")]
        public string Description { get; set; }

        /// <summary>
        /// Analysis code. The date on which the transaction occurred, eg. the date on which an invoice was entered. Example entering a 20111123 will be 23rd November 2011. Data type: DATETIME
        /// </summary>
        [XmlElement(ElementName = "dim_1")]
        public string Dim_1 {get;set;}

        /// <summary>
        /// Analysis code. Normal supplier invoice rate in the transaction currency. Data type: VARCHAR(20)
        /// </summary>
        [XmlElement(ElementName = "dim_2")]
        public string Dim_2 {get;set;}

        /// <summary>
        /// Analysis code. Normal supplier invoice rate in personal ID currency. Data type: VARCHAR(20)
        /// </summary>
        [XmlElement(ElementName = "dim_3")]
        public string Dim_3 {get;set;}

        /// <summary>
        /// Analysis code. The date the transaction rate is calculated on (due date). Data type: VARCHAR(17)
        /// </summary>
        [XmlElement(ElementName = "dim_4")]
        public string Dim_4 {get;set;}

        /// <summary>
        /// Optional additional value. Data type: VARCHAR(100)
        /// </summary>
        [XmlElement(ElementName = "dim_5")]
        public string Dim_5 {get;set;}

        /// <summary>
        /// Optional additional value. Data type: DATETIME
        /// </summary>
        [XmlElement(ElementName = "dim_6")]
        public string Dim_6 {get;set;}

        /// <summary>
        /// Optional additional value. Data type: VARCHAR(20)
        /// </summary>
        [XmlElement(ElementName = "dim_7")]
        public string Dim_7 {get;set;}

        /// <summary>
        /// Optional tracking value. Data type: VARCHAR(17)
        /// </summary>
        [XmlElement(ElementName = "ext_arch_ref")]
        public string Ext_arch_ref {get;set;}

        /// <summary>
        /// Value which will be transferred to the IMP_INVOICE API. May be referred to as an Invoice number. Optional tracking value. Data type: VARCHAR(17)
        /// </summary>
        [XmlElement(ElementName = "ext_inv_ref")]
        public string Ext_inv_ref { get; set; }

        /// <summary>
        /// Record update time. Data type: DATETIME
        /// </summary>
        [XmlElement(ElementName = "last_update")]
        public DateTime Last_update {get;set;}

        /// <summary>
        /// Optional analysis value. May be referred to as an entry number. Data type: VARCHAR(30)
        /// </summary>
        [XmlElement(ElementName = "order_id")]
        public string Order_id {get;set;}

        /// <summary>
        /// Unique reference within document. Transaction number within Voucher that will be used for references in subsequent Agresso transactions. Data type: INT
        /// </summary>
        [XmlElement(ElementName = "sequence_no")]
        public string Sequence_no {get;set;}

        /// <summary>
        /// Accounting standard. Data type: CHAR(1)
        /// </summary>
        [XmlElement(ElementName = "status")]
        public string Status {get;set;}

        /// <summary>
        /// Tax code. Data type: VARCHAR(10)
        /// </summary>
        [XmlElement(ElementName = "tax_code")]
        public string Tax_code {get;set;}

        /// <summary>
        /// Automatically generated column.
        /// </summary>
        [XmlElement(ElementName = "trans_date")]
        public DateTime Trans_date {get;set;}

        /// <summary>
        /// Unique reference for a single sales invoice. Transaction number. Data type: INT IDENTITY SEED 1 INCREMENT 1:
        /// </summary>
        [XmlElement(ElementName = "trans_id")]
        public string Trans_id {get;set;}

        /// <summary>
        /// Transaction type. Data type: VARCHAR(1)
        /// </summary>
        [XmlElement(ElementName = "type")]
        public string Type {get;set;}

        /// <summary>
        /// User ID of the user recording the transaction. Data type: CHAR(8)
        /// </summary>
        [XmlElement(ElementName = "user_id")]
        public string User_id {get;set;}

        /// <summary>
        /// Optional tracking value. Data type: VARCHAR(30)
        /// </summary>
        [XmlElement(ElementName = "value_2")]
        public string Value_2 {get;set;}

        /// <summary>
        /// Optional tracking value. Data type: VARCHAR(20)
        /// </summary>
        [XmlElement(ElementName = "value_3")]
        public string Value_3 {get;set;}

        /// <summary>
        /// The date that the invoice was sent by the business. Default is current date. Data type: DATETIME
        /// </summary>
        [XmlElement(ElementName = "voucher_date")]
        public DateTime Voucher_date {get;set;}

        /// <summary>
        /// Unique reference within company. A unique reference number representing the transaction as a whole. It must be unique for every transaction. Data type: INT
        /// </summary>
        [XmlElement(ElementName = "voucher_no")]
        [MapTo("int_documentno", true, "", "", -1, -1)]
        public string Voucher_no {get;set;}

        /// <summary>
        /// Voucher type, eg. identifies if the transaction is from Timesheets or External System. Data type: VARCHAR(1)
        /// </summary>
        [XmlElement(ElementName = "voucher_type")]
        public string Voucher_type {get;set;}

        /// <summary>
        /// DateTime fields need an xs:dateTime value in the element. With XmlSerializer, a missing
        /// element leaves DateTime.MinValue, which cannot be told apart from a real value, and an
        /// empty element makes deserialization fail.
        /// </summary>
        [XmlElement(ElementName = "arrival_date")]
        public DateTime Arrival_date { get; set; }
        /// <summary>
        /// Arrival_date2 follows the same DateTime rule as Arrival_date: missing reads as MinValue
        /// and empty fails.
        /// </summary>
        [XmlElement(ElementName = "arrival_date2")]
        public DateTime Arrival_date2 { get; set; }

        /// <summary>
        /// Due_date follows the same DateTime rule: a missing element gives MinValue, and an empty
        /// or badly formatted element fails the whole document.
        /// </summary>
        [XmlElement(ElementName = "due_date")]
        public DateTime Due_date { get; set; }
        /// <summary>
        /// Due_date2 is a string, unlike Due_date, so any text including an empty element is
        /// accepted. No date check is made on it.
        /// </summary>
        [XmlElement(ElementName = "due_date2")]
        public string Due_date2 { get; set; }

        /// <summary>
        /// Amount is nullable, so a missing element gives null instead of zero. With XmlSerializer,
        /// null can also come from an element marked xsi:nil, while an empty element without it
        /// fails.
        /// </summary>
        [XmlElement(ElementName = "amount")]
        public decimal? Amount { get; set; }
    }
}
