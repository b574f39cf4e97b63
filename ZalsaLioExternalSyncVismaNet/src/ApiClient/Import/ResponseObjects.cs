/*
 * Plain classes that Visma.net response JSON is bound to by property name. Seven of them carry
 * fields (sub-account segments, tax details, payment-method details, price classes, main address
 * and main contact); the rest are empty and only give a nested object a type, so its contents are
 * dropped when read. Names keep the API's mixed casing; Newtonsoft matches keys to property names
 * case-insensitively when reading.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    // Nested Visma.net response objects with only the fields the jobs read; the others are left out.
    public class SubAccount { public SubAccountSegment[] Segments { get; set; } }
    /// <summary>
    /// segmentId is a plain int, so a segment whose JSON lacks that key reads as 0 rather than
    /// null.
    /// </summary>
    public class SubAccountSegment { public int segmentId { get; set; } public string segmentValue { get; set; } }
    /// <summary>
    /// VatRate and VatAmount are non-nullable decimals, so a tax line missing either key reads as
    /// 0.
    /// </summary>
    public class TaxDetail { public string taxId { get; set; } public decimal VatRate { get; set; } public decimal VatAmount { get; set; } }
    /// <summary>
    /// Unlike the export-side payment-method detail, both fields here are bare strings; the value
    /// comes back unwrapped.
    /// </summary>
    public class SupplierPaymentMethodDetail { public string paymentMethodDetailDescription { get; set; } public string paymentMethodDetailValue { get; set; } }
    public class PriceClass { public string Id { get; set; } public string Description { get; set; } }
    /// <summary>
    /// From here down, every class without properties keeps none of the fields of the JSON object
    /// bound to it.
    /// </summary>
    public class Address { }
    public class Allocationrule { }
    public class Attribute { }
    public class Billingrule { }
    public class Branch { }
    public class Contact { }
    public class Customerlocation { }
    public class Defaccount { }
    public class Defaccrualaccount { }
    public class Defaccrualsub { }
    public class Defsub { }
    public class Employee { }
    public class Employeeclass { }
    public class Lotserialclass { }
    /// <summary>
    /// Not the same type as the empty Address above; only these four address fields are kept.
    /// </summary>
    public class MainAddress { public string AddressLine1 { get; set; } public string AddressLine2 { get; set; } public string PostalCode { get; set; } public string City { get; set; } }
    public class MainContact { public string Name { get; set; } public string Email { get; set; } public string Web { get; set; } public string Phone1 { get; set; } public string Phone2 { get; set; } }
    public class OrdersToApply { }
    public class Packaging { }
    public class Parentrecord { }
    public class Paymentmethod { }
    public class Postingclass { }
    public class Pricemanager { }
    public class Projecttask { }
    public class Remitaddress { }
    public class Remitcontact { }
    public class Salesaccount { }
    public class Salescategory { }
    public class Saleseuaccount { }
    public class Salesexportaccount { }
    public class Salesnontaxableaccount { }
    public class Salesperson { }
    public class Salessubaccount { }
    public class Seller { }
    public class Supplieraccount { }
    public class Supplieraddress { }
    public class Supplierclass { }
    public class Suppliercontact { }
    public class Supplierdetail { }
    public class Typeofwork { }
    public class VatZone { }
    public class Vatcode { }
    public class Warehousedetail { }
    public class Writeoffreasoncode { }
    public class Location { }
}
