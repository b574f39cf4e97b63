/*
 * Creates a supplier through the accounting API from a sync item's flat XML. Execute copies named
 * root child elements into a SupplierExport and looks up the payment terms id. It then sends the
 * supplier with CreateSupplier and wraps the same object in the result for debug output. A missing
 * element leaves the matching field null.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Export;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Suppliers
{
    public class SupplierCreateExport : IVismaEEkonomiExportProvider
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly int _companyId;

        public SupplierCreateExport(IVismaEEkonomiRepository vismaEEkonomiRepository, int companyId)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _companyId = companyId;
        }

        public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
        {
            SupplierExport supplier = new SupplierExport();

            // A document with no root element fails here, before any API call.
            var root = model.Data.Root ?? throw new NullReferenceException("Root of XDocument is null."); 
            supplier.Name = root.Element("str_name")?.Value;

            // Single throws when the returned terms list has zero or several entries, which aborts
            // before the supplier is created; a null list leaves TermsOfPaymentId null.
            supplier.TermsOfPaymentId = _vismaEEkonomiRepository.GetTermsOfPayments(30)?.Single().Id;

            supplier.SupplierNumber = root.Element("str_number")?.Value;
            supplier.CorporateIdentityNumber = root.Element("str_organisation_number")?.Value;
            supplier.Address1 = root.Element("str_mailing_address")?.Value;
            supplier.Address2 = root.Element("str_mailing_address2")?.Value;
            supplier.PostalCode = root.Element("str_zipcode")?.Value;
            supplier.City = root.Element("str_city")?.Value;
            supplier.Telephone = root.Element("str_telephone")?.Value;
            supplier.EmailAddress = root.Element("str_email")?.Value;
            supplier.BankgiroNumber = root.Element("str_bgiro")?.Value;
            supplier.PlusgiroNumber = root.Element("str_pgiro")?.Value;

            supplier.IsActive = true;
            // Only the exact text "1" turns payment reference numbers on; "0", "true" or a missing
            // element leave it false.
            supplier.UsesPaymentReferenceNumbers = root.Element("int_ocr_supplier")?.Value == "1";

            _vismaEEkonomiRepository.CreateSupplier(supplier);

            return new SupplierExportResult(supplier);
        }
    }
}
