/*
 * Read-only adapter that passes one parsed line to the EDI service through IImportEdiLineModel,
 * reading each value from the wrapped line on access; Quantity and PriceBuy become decimal? but
 * are never null here.
 */
using ZalsaLio.Core.Services.Edi;
using ZalsaLio.ExternalSync.Zenvatra.Import.Models;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Models
{
    internal class ImportZenvaTraEdiLineModel : IImportEdiLineModel
    {
        private readonly EdiNoteLineDto _line;

        public ImportZenvaTraEdiLineModel(EdiNoteLineDto line)
        {
            _line = line;
        }

        public string ArticleNo => _line.ArticleNo;

        public string Name => _line.Name;

        public decimal? Quantity => _line.Quantity;

        public decimal? PriceBuy => _line.PriceBuy;

        public string Unit => _line.Unit;

        public decimal? Discount => _line.Discount;
    }
}
