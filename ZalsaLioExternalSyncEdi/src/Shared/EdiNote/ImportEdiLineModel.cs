/*
 * Exposes one parsed EdiLine as the line model the EDI import service reads. Each property reads
 * the wrapped line on every access rather than copying it.
 */
using ZalsaLio.Core.Services.Edi;

namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    public class ImportEdiLineModel : IImportEdiLineModel
    {
        private readonly EdiLine _ediLine;

        public ImportEdiLineModel(EdiLine ediLine)
        {
            _ediLine = ediLine;
        }

        public string ArticleNo => _ediLine.ArticleNo;

        public string Name => _ediLine.Name;

        public decimal? Quantity => _ediLine.Quantity;

        public decimal? PriceBuy => _ediLine.PriceBuy;

        public string Unit => _ediLine.Unit;

        public decimal? Discount => _ediLine.Discount;
    }
}
