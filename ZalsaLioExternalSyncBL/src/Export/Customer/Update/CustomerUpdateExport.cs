/*
 * Builds a customer update request from elements under the root of the model's XML and sends it to
 * the repository. Each element that is missing leaves its field null. No exception is caught here,
 * so a failing update reaches the caller and no result is returned.
 */
namespace ZalsaLio.ExternalSync.BL.Export.Customer.Update
{
    using BlInfoApiWrapper.Dto;

    using ZalsaLio.Core.Services.ExternalSync;
    using ZalsaLio.Core.Types.Enums;

    /// <summary>
    /// Specifies the <see cref="CustomerUpdateExport"/>.
    /// </summary>
    public class CustomerUpdateExport : IBLExportProvider
    {
        /// <summary>
        /// Created for one configuration by the factory and used for the single update call.
        /// </summary>
        private readonly IBLRepository _repository;

        /// <summary>
        /// Initializes a new instance of the <see cref="CustomerUpdateExport"/> class.
        /// </summary>
        /// <param name="repository">The <see cref="IBLRepository"/>.</param>
        public CustomerUpdateExport(IBLRepository repository)
        {
            this._repository = repository;
        }

        /// <summary>
        /// The execute.
        /// </summary>
        /// <param name="model">
        /// The model.
        /// </param>
        /// <returns>
        /// The <see cref="IExternalSyncExportResult"/>.
        /// </returns>
        public IExternalSyncExportResult Execute(IExternalSyncModelResult model)
        {
            // Assumes Root is present, because Root is read without a null check. Ids and invoice
            // contact fields are copied as raw strings without trimming or conversion.
            var customer = new PutCustomerRequestItem
            {
                Id = model.Data.Root.Element("str_no")?.Value,
                OrganisationNumber = model.Data.Root.Element("str_corporateno")?.Value,
                Name = model.Data.Root.Element("str_assigner")?.Value,
                YourReference = model.Data.Root.Element("str_invoice_name")?.Value,
                Street = model.Data.Root.Element("str_invoice_address1")?.Value,
                Zip = model.Data.Root.Element("str_invoice_postcode")?.Value,
                City = model.Data.Root.Element("str_invoice_city")?.Value,
                Phone = model.Data.Root.Element("str_invoice_phone")?.Value,
                Mobile = model.Data.Root.Element("str_invoice_mobile")?.Value,
                Fax = model.Data.Root.Element("str_invoice_fax")?.Value,
                Email = model.Data.Root.Element("str_invoice_email")?.Value,
            };

            this._repository.UpdateCustomer(customer);

            // The result wraps the same request object that was sent.
            return new CustomerUpdateExportResult(customer);
        }
    }
}
