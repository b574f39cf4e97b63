/*
 * Presents a parsed Edi to the EDI import service. Reference, dates, order fields and supplier
 * name come from the file; supplier number and company come from the import config.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.Edi;

namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    public class ImportEdiModel : IImportEdiModel
    {
        private readonly Edi _edi;
        private readonly IEdiImportConfig _config;

        public ImportEdiModel(Edi edi, IEdiImportConfig config)
        {
            _edi = edi;
            _config = config;
        }

        public string Reference => _edi.Reference;

        /// <summary>
        /// Lazy projection: each enumeration creates new ImportEdiLineModel wrappers over the
        /// current lines.
        /// </summary>
        public IEnumerable<IImportEdiLineModel> Lines => _edi.Lines.Select(x => new ImportEdiLineModel(x));

        /// <summary>
        /// Every imported EDI starts as NotProcessed, whatever the file contains.
        /// </summary>
        public int? Status => (int)EdiStatus.NotProcessed;

        public string OrderMarking => _edi.OrderMarking;

        public DateTime? Date => _edi.Date;

        /// <summary>
        /// Taken from the config rather than the file, so it is the configured supplier even when
        /// SupplierName says otherwise.
        /// </summary>
        public int? Supplier => _config.SupplierNumber;

        public string SupplierName => _edi.SupplierName;

        public int? Company => _config.CompanyId;

        public string OrderNumber => _edi.OrderNumber;
    }
}
