// DTOs of the BlInfoApiWrapper stand-in (see Api.cs): only the members ZalsaLioExternalSyncBL sets or reads.
using System.Collections.Generic;

namespace BlInfoApiWrapper.Dto
{
    public class GetClientResponseItem { public string PublicKey { get; set; } }

    public class PostCustomerRequestItem
    {
        public string Id { get; set; }
        public string OrganisationNumber { get; set; }
        public string Name { get; set; }
        public string YourReference { get; set; }
        public string Box { get; set; }
        public string Zip { get; set; }
        public string City { get; set; }
        public string Phone { get; set; }
        public string Mobile { get; set; }
        public string Fax { get; set; }
        public string Email { get; set; }
        public string PaymentTerms { get; set; }
        public int VatCode { get; set; }
        public int Pricelist { get; set; }
        public string Gln { get; set; }
    }

    public class PostCustomerResponseItem { public string Id { get; set; } }

    public class PutCustomerRequestItem
    {
        public string Id { get; set; }
        public string OrganisationNumber { get; set; }
        public string Name { get; set; }
        public string YourReference { get; set; }
        public string Street { get; set; }
        public string Zip { get; set; }
        public string City { get; set; }
        public string Phone { get; set; }
        public string Mobile { get; set; }
        public string Fax { get; set; }
        public string Email { get; set; }
    }

    public class PutCustomerResponseItem { }

    public class PostProjectRequestItem
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Status { get; set; }
        public string StartDate { get; set; }
        public string StopDate { get; set; }
        public string CustomerId { get; set; }
        public string Comment { get; set; }
        public string ContactPerson { get; set; }
        public string Category { get; set; }
        public bool Closed { get; set; }
        public string ResponsiblePerson { get; set; }
    }

    public class PutProjectRequestItem : PostProjectRequestItem { }

    public class PostProjectResponseItem { }

    public class PutProjectResponseItem { }

    public class PostSupplierRequestItem
    {
        public string Id { get; set; }
        public string OrganisationId { get; set; }
        public string Name { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string Zipcode { get; set; }
        public string City { get; set; }
        public string Phone { get; set; }
        public string Email { get; set; }
        public string Bg { get; set; }
        public string Pg { get; set; }
        public string PaymentTerms { get; set; }
    }

    public class PostSupplierResponseItem { }

    public class PostOrderRequestItem { }

    public class PostOrderResponseItem { }

    public class PostJournalRequestItem
    {
        public string EntryInfoBy { get; set; }
        public string EntryInfoDate { get; set; }
        public string JournalEntryDate { get; set; }
        public string JournalEntryText { get; set; }
        public string JournalId { get; set; }
        public string JournalName { get; set; }
        public string LockingInfoBy { get; set; }
        public string LockingInfoDate { get; set; }
        public string ReportDate { get; set; }
        public List<GetLedgerEntryResponseItem> LedgerEntries { get; set; } = new List<GetLedgerEntryResponseItem>();
    }

    public class GetLedgerEntryResponseItem
    {
        public string AccountId { get; set; }
        public decimal Amount { get; set; }
        public string CostBearerId { get; set; }
        public string CostCenterId { get; set; }
        public string Date { get; set; }
        public string ProjectId { get; set; }
        public int Quantity { get; set; }
        public string Text { get; set; }
    }

    public class PostJournalResponseItem
    {
        public string JournalEntryDate { get; set; }
        public int JournalEntryId { get; set; }
        public string JournalId { get; set; }
    }

    public class PostSupplierInvoiceRequestItem
    {
        public string SupplierId { get; set; }
        public string InvoiceNumber { get; set; }
        public string InvoiceDate { get; set; }
        public string DueDate { get; set; }
        public decimal AmountInLocalCurrency { get; set; }
        public decimal AmountInOriginalCurrency { get; set; }
        public string Currency { get; set; }
        public string ProjectId { get; set; }
        public string CostCenterId { get; set; }
        public string CostBearerId { get; set; }
        public string Comment { get; set; }
        public bool ExternalWatch { get; set; }
        public bool LockedFromPayment { get; set; }
        public string Ocr { get; set; }
        public bool Paid { get; set; }
        public bool Preliminary { get; set; }
        public string RegisteredByUser { get; set; }
        public bool Attested { get; set; }
        public List<string> DocumentIds { get; set; } = new List<string>();
        public string JournalEntryDate { get; set; }
        public int JournalEntryId { get; set; }
        public string JournalId { get; set; }
    }

    public class PostSupplierInvoiceResponseItem { public int ConsecutiveNumber { get; set; } }

    public class PostDocumentResponseItem { public int Id { get; set; } }

    public class GetPaymentResponseItem
    {
        public string PaymentDate { get; set; }
        public decimal AmountInLocalCurrency { get; set; }
    }
}
