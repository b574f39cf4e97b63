/*
 * Turns a customer held as XML into a create request for the accounting API. Execute reads named
 * child elements of the model's root, fills a PostCustomerRequestItem from them and some fixed
 * terms, posts it through the repository and wraps the response in a result.
 */
using BlInfoApiWrapper.Dto;
using ZalsaLio.Core.Services.ExternalSync;
using System.Xml.Linq;

namespace ZalsaLio.ExternalSync.BL.Export.Customer.Create;

public class CustomerCreateExport : IBLExportProvider
{
    private readonly IBLRepository _blRepository;

    public CustomerCreateExport(IBLRepository blRepository)
    {
        _blRepository = blRepository;
    }

    public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
    {
        // Each field takes the text of its element under the root, or null when that element is
        // absent. Payment terms are always "30" and VAT code 25. Pricelist falls back to 1 when
        // str_pricelist is missing or not an integer: "3" gives 3, "3a" gives 1.
        PostCustomerRequestItem customer =
             new()
             {
                 Id = null,
                 OrganisationNumber = model.Data.Root.Element(XName.Get("str_corporateno"))?.Value,
                 Name = model.Data.Root.Element(XName.Get("str_assigner"))?.Value,
                 YourReference = model.Data.Root.Element(XName.Get("str_invoice_name"))?.Value,
                 Box = model.Data.Root.Element(XName.Get("str_invoice_address1"))?.Value,
                 Zip = model.Data.Root.Element(XName.Get("str_invoice_postcode"))?.Value,
                 City = model.Data.Root.Element(XName.Get("str_invoice_city"))?.Value,
                 Phone = model.Data.Root.Element(XName.Get("str_invoice_phone"))?.Value,
                 Mobile = model.Data.Root.Element(XName.Get("str_invoice_mobile"))?.Value,
                 Fax = model.Data.Root.Element(XName.Get("str_invoice_fax"))?.Value,
                 Email = model.Data.Root.Element(XName.Get("str_invoice_email"))?.Value,
                 PaymentTerms = "30",
                 VatCode = 25,
                 Pricelist = int.TryParse(model.Data.Root.Element(XName.Get("str_pricelist"))?.Value, out var value) ? value : 1,
                 Gln = model.Data.Root.Element(XName.Get("str_einvoice_id"))?.Value
             };

        // The result keeps the repository's response, not the request.
        return new CustomerCreateExportResult(_blRepository.PostCustomer(customer));
    }
}
