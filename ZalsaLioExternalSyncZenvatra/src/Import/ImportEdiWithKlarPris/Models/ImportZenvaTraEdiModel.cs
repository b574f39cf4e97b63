/*
 * Adapts a parsed EDI note and the sync config to the model the EDI service imports. Values are
 * read from the note on each access, and Lines creates new line wrappers on every enumeration.
 */
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Zenvatra.Import.Models;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Models
{
    internal class ImportZenvaTraEdiModel : IImportEdiModel
    {
        private readonly EdiNoteDto _edi;
        private readonly IEdiWithArticleImportConfig _config;

        public ImportZenvaTraEdiModel(EdiNoteDto edi, IEdiWithArticleImportConfig config)
        {
            _edi = edi;
            _config = config;
        }

        public string Reference => _edi.Reference;

        public IEnumerable<IImportEdiLineModel> Lines => _edi.Lines.Select(x => new ImportZenvaTraEdiLineModel(x));

        /// <summary>
        /// Every imported note gets a fixed Status of 0.
        /// </summary>
        public int? Status => 0;

        public string OrderMarking => _edi.OrderMarking;

        public DateTime? Date => _edi.Date;

        public string OrderNumber { get => _edi.OrderNumber; }

        /// <summary>
        /// The only settable member; ImportEdi assigns the resolved supplier number after
        /// construction.
        /// </summary>
        public int? Supplier { get; set; }

        public string SupplierName => _edi.SupplierName;

        public int? Company => _config.CompanyId;
    }
}
