/*
 * Uses PdfSharp to combine several PDF byte arrays into one, copying each input's pages in the
 * order the group yields them, and to read a single document's page count. Merge builds a new
 * document in memory and serializes it through SavePdf.
 */
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using System;
using System.Collections.Generic;
using System.IO;

namespace Melroro.Tools.Pdf.AutoMerge
{
    public class PdfPageMerger:IPdfPageMerger
    {
        public byte[] Merge(IEnumerable<byte[]> group)
        {
            using (var outputDoc = new PdfDocument())
            {
                foreach (var data in group)
                {
                    // Import mode is what allows these pages to be added to another document; a
                    // null or non-PDF array throws here.
                    var pdf = PdfReader.Open(new MemoryStream(data), PdfDocumentOpenMode.Import);
                    foreach (var page in pdf.Pages)
                    {
                        outputDoc.AddPage(page);
                    }
                }

                // For example, an empty group gives an empty byte array instead of a saved
                // zero-page PDF.
                if (outputDoc.PageCount == 0)
                {
                    return Array.Empty<byte>();
                }

                return SavePdf(outputDoc);
            }
        }

        public int GetPageCount(MergeDocument pdf)
        {
            using (var stream = new MemoryStream(pdf.Data))
            {
                // InformationOnly suffices because only the page count is read.
                var doc = PdfReader.Open(stream, PdfDocumentOpenMode.InformationOnly);
                return doc.PageCount;
            }
        }
        private byte[] SavePdf(PdfDocument outputDocument)
        {
            // PdfPage-Modifications were done. Now we save the file in a temp-stream.
            var stream = new MemoryStream();
            // Passing false leaves the stream open so ToArray can still read it.
            outputDocument.Save(stream, false);
            return stream.ToArray();
        }
    }
}
