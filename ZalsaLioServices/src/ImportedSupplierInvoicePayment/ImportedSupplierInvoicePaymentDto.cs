/*
 * Adapts an imported supplier invoice payment model to IImportedSupplierInvoicePaymentDto,
 * forwarding each value unchanged on every read. It matches ImportedInvoicePaymentDto except for
 * the extra SubType string.
 */
using System;
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;

namespace ZalsaLio.Services.ImportedSupplierInvoicePayment
{
    public class ImportedSupplierInvoicePaymentDto : IImportedSupplierInvoicePaymentDto
    {
        private readonly IImportedSupplierInvoicePaymentModel _model;

        public int? Company
        {
            get { return _model.Company; }
        }

        public int? DocumentNo
        {
            get { return _model.DocumentNo; }
        }

        public decimal? Sum
        {
            get { return _model.Sum; }
        }

        public DateTime? PaymentDate
        {
            get { return _model.PaymentDate; }
        }

        public int? NoDelete
        {
            get { return _model.NoDelete; }
        }

        public int? RowNum
        {
            get { return _model.RowNum; }
        }

        /// <summary>
        /// SubType is passed on as the model gives it, null or empty included; it is not checked
        /// against a set of allowed values.
        /// </summary>
        public string SubType
        {
            get { return _model.SubType; }
        }

        public int? Reference
        {
            get { return _model.Reference; }
        }

        public Guid? Guid
        {
            get { return _model.Guid; }
        }

        /// <summary>
        /// The model is stored without a null check; a null surfaces on the first property read.
        /// </summary>
        public ImportedSupplierInvoicePaymentDto(IImportedSupplierInvoicePaymentModel model)
        {
            _model = model;
        }
    }
}
