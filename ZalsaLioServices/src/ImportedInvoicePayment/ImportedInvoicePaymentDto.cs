/*
 * Adapts an imported invoice payment model to IImportedInvoicePaymentDto. Every property forwards
 * to the model on each read, with no truncation, rounding or defaulting, so nulls in the model
 * stay null.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedInvoicePayment;
using ZalsaLio.Core.Services.ImportedInvoicePayment;

namespace ZalsaLio.Services.ImportedInvoicePayment
{
    public class ImportedInvoicePaymentDto : IImportedInvoicePaymentDto
    {
        private readonly IImportedInvoicePaymentModel _model;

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

        public int? Reference
        {
            get { return _model.Reference; }
        }

        public Guid? Guid
        {
            get { return _model.Guid; }
        }

        /// <summary>
        /// The model is kept without a null check, so a null argument fails only when a property is
        /// first read.
        /// </summary>
        public ImportedInvoicePaymentDto(IImportedInvoicePaymentModel model)
        {
            _model = model;
        }
    }
}
