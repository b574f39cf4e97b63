using Melroro.Tools.Pdf.Implementations;
using Melroro.Tools.Pdf.Interfaces;

namespace Melroro.Tools.Pdf
{
    /// <summary>
    /// Creates a fresh merger per call; files that are no readable PDF go to the fallback converter.
    /// </summary>
    public class PdfMergerFactory
    {
        private readonly IConverter _fallbackConverter;

        public PdfMergerFactory(IConverter fallbackConverter)
        {
            _fallbackConverter = fallbackConverter;
        }

        public IPdfMerger Create()
        {
            return new PdfMerger(_fallbackConverter);
        }
    }
}
