/*
 * Adapts an imported invoice model to IImportedInvoiceDto. Most values are forwarded unchanged,
 * but the four string properties Project, CustomerName, InvoiceType and DueDate pass through the
 * Truncate extension on every read. The argument is fixed per property, and the model is read each
 * time, so nothing is cached.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedInvoice;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Types.Extensions.String.Truncate;

namespace ZalsaLio.Services.ImportedInvoice
{
    public class ImportedInvoiceDto : IImportedInvoiceDto
    {
        private readonly IImportedInvoiceModel _model;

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

        /// <summary>
        /// Project and InvoiceType both use 10 as their Truncate argument, while CustomerName and
        /// DueDate use 50.
        /// </summary>
        public string Project { get { return _model.Project.Truncate(10); } }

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

        public string CustomerName { get { return _model.CustomerName.Truncate(50); } }

        public string InvoiceType { get { return _model.InvoiceType.Truncate(10); } }

        public decimal? Sum
        {
            get { return _model.Sum; }
        }

        public int? NoDelete
        {
            get { return _model.NoDelete; }
        }

        public DateTime? Paid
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
        /// DueDate is a string on this DTO, unlike InvoiceDate and Paid, which stay DateTime?
        /// values and are not truncated.
        /// </summary>
        public string DueDate { get { return _model.DueDate.Truncate(50); } }

        public int? Canceled
        {
            get { return _model.Canceled; }
        }

        public Guid? Guid
        {
            get { return _model.Guid; }
        }


        /// <summary>
        /// The model is stored without a null check; a null model surfaces as an exception on the
        /// first property read.
        /// </summary>
        public ImportedInvoiceDto(IImportedInvoiceModel model)
        {
            _model = model;
        }
    }
}
