using Melroro.Tools.Pdf.AutoMerge;
using Melroro.Tools.Pdf.Exceptions;
using Melroro.Tools.Pdf.Interfaces;
using PdfSharp.Pdf.IO;
using System;
using System.Collections.Generic;
using System.IO;

namespace Melroro.Tools.Pdf.Implementations
{
    /// <summary>
    /// A .pdf that PDFsharp can read is taken as is; any other file, or a .pdf it cannot read, is
    /// converted first. A conversion that gives no readable PDF throws UnvalidPdfException.
    /// </summary>
    public class PdfMerger : IPdfMerger
    {
        private readonly IConverter _converter;
        private readonly List<byte[]> _documents = new List<byte[]>();

        public PdfMerger(IConverter converter)
        {
            _converter = converter;
        }

        public void AddDocument(byte[] data, string fileName)
        {
            if (string.Equals(Path.GetExtension(fileName), ".pdf", StringComparison.OrdinalIgnoreCase) && IsReadable(data))
            {
                _documents.Add(data);
                return;
            }

            var converted = _converter.Convert(data, fileName);
            if (!IsReadable(converted))
                throw new UnvalidPdfException($"Converted file {fileName} is not a readable PDF", converted);
            _documents.Add(converted);
        }

        public byte[] MergeDocuments()
        {
            return new PdfPageMerger().Merge(_documents);
        }

        private static bool IsReadable(byte[] data)
        {
            try
            {
                PdfReader.Open(new MemoryStream(data), PdfDocumentOpenMode.Import).Dispose();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
