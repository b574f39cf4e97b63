/*
 * Maintains the imported_customer table for one company at a time, with each customer identified
 * by company plus customer number. Import upserts a customer and copies every field from the
 * import on each call. DisableCustomer only sets the inactive flag on an existing row. GetGuidId
 * reads back the guid for a number. DeleteAll clears the company's rows except those with
 * int_nodelete equal to 1. Every method opens and disposes its own context, so calls share nothing
 * but the connection string. Because Import overwrites int_inactive, a customer disabled earlier
 * becomes active again if a later import brings an inactive value of 0.
 */
using ZalsaLio.Core.Infrastructure.ImportedCustomer;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Extensions.String.Truncate;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using ZalsaLio.Infrastructure.CustomerImport;
using System;
using System.Data.Entity;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedCustomer
{
    public class ImportedCustomerRepository : IImportedCustomerRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedCustomerRepository(
            ISystemOptions systemOptions
        )
        {
            this._systemOptions = systemOptions;
        }

        /// <summary>
        /// Rows flagged int_nodelete = 1 survive; all other rows of the company are deleted.
        /// </summary>
        public void DeleteAll(int companyId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Delete
                db.DeleteWhere<EntityFramework.ImportedCustomer>(x => (x.int_company == companyId && x.int_nodelete != 1));
            }
        }


        /// <summary>
        /// Returns true only when a matching customer exists and was not already inactive. A
        /// missing row or one whose int_inactive is already 1 returns false without saving. A null
        /// int_inactive counts as 0, so such a row is disabled.
        /// </summary>
        public bool DisableCustomer(string customerNo, int? companyId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Get
                var entity = db.imported_customer.FirstOrDefault(x => x.str_no == customerNo && x.int_company == companyId);

                // Update
                if (entity != null && entity.int_inactive.GetValueOrDefault() != 1)
                {
                    entity.int_inactive = 1;
                    db.Entry(entity).State = EntityState.Modified;
                    try
                    {
                        db.SaveChanges();
                        return true;
                    }
                    catch
                    {
                        // The catch only rethrows, so a SaveChanges failure reaches the caller
                        // unchanged rather than turning into false.
                        throw;
                    }
                }

                return false;
            }
        }


        /// <summary>
        /// Upserts on company plus customer number. The creation time is set only for a new row,
        /// and all other columns are replaced with the import's values on each call.
        /// </summary>
        public bool Import(IImportedCustomerDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var entity = db.imported_customer.FirstOrDefault(x => x.str_no == dto.No && x.int_company == dto.Company);

                // Add new if needed
                if (entity == null)
                {
                    entity = new EntityFramework.ImportedCustomer();
                    entity.time_created = DateTime.Now;
                }

                entity.int_company = dto.Company;
                entity.str_no = dto.No;
                // CorporateNo and Assigner are cut to the lengths that CustomerImportMerge
                // defines; every other string is stored as given.
                entity.str_corporateno =	dto.CorporateNo.Truncate(CustomerImportMerge.CorporateNoMaxLength);
                entity.str_assigner = dto.Assigner.Truncate(CustomerImportMerge.NameMaxLength);
                entity.str_invoice_name = dto.InvoiceName;
                entity.str_invoice_address1 = dto.InvoiceAddress1;
                entity.str_invoice_address2 = dto.InvoiceAddress2;
                entity.str_invoice_postcode = dto.InvoicePostcode;
                entity.str_invoice_city = dto.InvoiceCity;
                entity.str_invoice_phone = dto.InvoicePhone;
                entity.str_pricelist = dto.PriceList;
                entity.str_invoice_mobile = dto.InvoiceMobile;
                entity.str_invoice_fax = dto.InvoiceFax;
                entity.str_invoice_email = dto.InvoiceEmail;
                entity.str_comment = dto.Comment;
                entity.time_modified = DateTime.Now;
                entity.int_buildservice = dto.BuildService;
                entity.str_discount_agreement = dto.DiscountAgreement;
                entity.int_nodelete = dto.NoDelete;
                entity.str_paycond = dto.PaymentCondition;
                entity.str_vatno = dto.VatNo;
                entity.int_einvoice_enabled = dto.EinvoiceEnabled;
                // Written on every import, so this can undo DisableCustomer.
                entity.int_inactive = dto.Inactive;
                entity.guid_id = dto.GuidId;
                entity.str_electronic_reference = dto.ElectronicReference;
                entity.int_project0 = dto.Project0;
                entity.int_project1 = dto.Project1;
                entity.int_project2 = dto.Project2;
                entity.str_customer_category = dto.CustomerCategory;
                entity.int_printoption_invoice = dto.PrintOptionInvoice;
                entity.str_customer_notes = dto.CustomerNotes;
                entity.str_bookkeeping_template = dto.BookkeepingTemplate;
                entity.int_private_customer = dto.PrivateCustomerFlag;
                entity.str_einvoice_id = dto.EdiGlnNumber;
                entity.ManualExport = dto.ManualExport;
                entity.AdministrationFee = dto.AdministrationFee;
                entity.TaxReductionDescriptionOrProperty = dto.TaxReductionDescriptionOrProperty;
                entity.TaxReductionHousingCooperativeIdentityNumber = dto.TaxReductionHousingCooperativeIdentityNumber;

                // An entity with id 0 has not been stored yet and is inserted; any other id is
                // updated.
                db.Entry(entity).State = entity.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                try
                {
                    db.SaveChanges();
                }
                catch
                {
                    throw;
                }
                
                // Reaching this line means the save succeeded; errors surface only as exceptions.
                return true;
            }
        }


        public Guid? GetGuidId(ICustomerGuidIdDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Returns null when no customer matches or the stored guid is null.
                // SingleOrDefault throws if more than one row shares the company and number.
                return db.imported_customer
                    .Where(c => c.int_company == dto.CompanyId && c.str_no == dto.CustomerNumber)
                    .Select(c => c.guid_id)
                    .SingleOrDefault();
            }
        }
    }
}
