/*
 * Adapts an imported supplier invoice model to a DTO and sends supplier invoices to
 * IImportedSupplierInvoiceRepository. The DTO forwards every value unchanged on each read and
 * applies no Truncate, unlike ImportedInvoiceDto. The service offers two import paths: single
 * models wrapped in the DTO, or a batch of adapters handed over as they are. It also offers a
 * company-wide delete, deletion of rows outside a keep list and a lookup of local currency
 * settings, all forwarded directly to the repository.
 */
using System;
using System.Collections.Generic;
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedSupplierInvoice;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;

namespace ZalsaLio.Services.ImportedSupplierInvoice
{
    public class ImportedSupplierInvoiceDto : IImportedSupplierInvoiceDto
    {
        private readonly IImportedSupplierInvoiceModel _model;

        public int? Project0
        {
            get { return _model.Project0; }
        }

        public int? Project1
        {
            get { return _model.Project1; }
        }

        public int? Project2
        {
            get { return _model.Project2; }
        }
        
        public int? DocumentNo
        {
            get { return _model.DocumentNo; }
        }
        
        public int? CompanyId
        {
            get { return _model.CompanyId; }
        }
        
        public DateTime? InvoiceDate
        {
            get { return _model.InvoiceDate; }
        }
        
        public string SupplierName
        {
            get { return _model.SupplierName; }
        }
        
        public string SupplierInvoiceType
        {
            get { return _model.SupplierInvoiceType; }
        }
        
        public decimal? Sum
        {
            get { return _model.Sum; }
        }
        
        public string SupplierInvoiceNo
        {
            get { return _model.SupplierInvoiceNo; }
        }
        
        public int? NoDelete
        {
            get { return _model.NoDelete; }
        }
        
        /// <summary>
        /// Paid is a string here, whereas ImportedInvoiceDto exposes Paid as DateTime?.
        /// </summary>
        public string Paid
        {
            get { return _model.Paid; }
        }
        
        public decimal? Total
        {
            get { return _model.Total; }
        }
        
        public decimal? InvoiceTotal
        {
            get { return _model.InvoiceTotal; }
        }
        
        /// <summary>
        /// SupplierName and Project are returned uncut; this DTO applies no length limit to them.
        /// </summary>
        public string Project
        {
            get { return _model.Project; }
        }
        
        public Guid? Guid
        {
            get { return _model.Guid; }
        }
        
        /// <summary>
        /// No null check is made on the model.
        /// </summary>
        public ImportedSupplierInvoiceDto(IImportedSupplierInvoiceModel model)
        {
            _model = model;
        }
    }

    public class ImportedSupplierInvoiceService : IImportedSupplierInvoiceService
    {
        private readonly IImportedSupplierInvoiceRepository _importedSupplierInvoiceRepository;

        public ImportedSupplierInvoiceService(IImportedSupplierInvoiceRepository importedSupplierInvoiceRepository)
        {
            _importedSupplierInvoiceRepository = importedSupplierInvoiceRepository;
        }

        public void DeleteAll(int companyId)
        {
            _importedSupplierInvoiceRepository.DeleteAll(companyId);
        }

        /// <summary>
        /// The batch overload passes the adapter sequence straight through without wrapping items
        /// in ImportedSupplierInvoiceDto; any enumeration of the sequence happens in the
        /// repository.
        /// </summary>
        public void Import(
            IEnumerable<ZalsaLio.Core.Types.__ImportedSupplierInvoice.IImportedSupplierInvoiceAdapter> supplierInvoices)
        {
            _importedSupplierInvoiceRepository.Import(supplierInvoices);
        }

        public void Import(IImportedSupplierInvoiceModel model)
        {
            _importedSupplierInvoiceRepository.Import(new ImportedSupplierInvoiceDto(model));
        }

        /// <summary>
        /// companyId is nullable here, unlike DeleteAll's int, and each keepRows tuple pairs three
        /// nullable job values with a nullable document number; all three arguments go to the
        /// repository unchanged.
        /// </summary>
        public void DeleteOtherRows(
            int? companyId,
            Guid guid,
            IEnumerable<(int? job0, int? job1, int? job2, int? documentNumber)> keepRows)
        {
            _importedSupplierInvoiceRepository.DeleteOtherRows(companyId, guid, keepRows);
        }

        public ZalsaLio.Core.Types.__SupplierInvoice.SupplierInvoiceLocalCurrencySettings GetLocalCurrencySettings()
        {
            return _importedSupplierInvoiceRepository.GetLocalCurrencySettings();
        }
    }
}
