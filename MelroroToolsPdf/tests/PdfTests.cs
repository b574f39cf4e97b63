/*
 * Tests page merging, automatic grouping, the merger that converts on demand, and both
 * CloudConvert converters. PDFs are built in memory with a chosen page count. The converters talk
 * to a LocalServer whose handler checks each request and replies with a status and body chosen by
 * the test.
 */
using Melroro.Tests;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Melroro.Tools.Pdf.AutoMerge;
using Melroro.Tools.Pdf.Converters;
using Melroro.Tools.Pdf.Exceptions;
using Melroro.Tools.Pdf.Interfaces;
using PdfSharp.Pdf;
using Xunit;

namespace Melroro.Tools.Pdf.Tests
{
    public class PdfTests
    {
        /// <summary>
        /// Makes a valid PDF of blank pages, so results can be checked by counting pages.
        /// </summary>
        static byte[] Pdf(int pages)
        {
            using (var doc = new PdfDocument())
            using (var stream = new MemoryStream())
            {
                for (var i = 0; i < pages; i++) doc.AddPage();
                doc.Save(stream, false);
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Counts pages with the same merger class that the tests exercise.
        /// </summary>
        static int Pages(byte[] pdf) => new PdfPageMerger().GetPageCount(new MergeDocument { Data = pdf });

        [Fact]
        public void MergesPdfsAndCountsPages()
        {
            var merged = new PdfPageMerger().Merge(new[] { Pdf(1), Pdf(2) });
            Assert.Equal(3, Pages(merged));
            // Merging no documents gives an empty byte array, not an empty PDF.
            Assert.Empty(new PdfPageMerger().Merge(new byte[0][]));
        }

        [Fact]
        public void AutoMergerSplitsByDocumentAndPageLimits()
        {
            // The documents have 1, 2 and 3 pages.
            var docs = new[] { 1, 2, 3 }.Select(n => new MergeDocument { Name = "d" + n, Data = Pdf(n) }).ToList();
            // The 1 MiB size limit is far above these small files, so only the document-count and
            // page limits decide.
            var config = new AutoMergerConfig { MaxDocuments = 2, MaxFileSizeBytes = 1 << 20, MaxPageSize = 25, MergeNamePrefix = "Inv_" };
            var merged = new AutoMerger(new PdfPageMerger(), config).AutoMerge(docs).ToList();
            // MaxDocuments 2 closes the first group after d1 and d2 (3 pages); d3 forms the second
            // group, also 3 pages.
            Assert.Equal(new[] { "Inv_1", "Inv_2" }, merged.Select(x => x.Name));
            Assert.Equal(new[] { 3, 3 }, merged.Select(x => Pages(x.Data)));

            // With at most 2 pages per file, d1 and d2 cannot share a file (1+2=3), and d3 alone
            // exceeds the limit yet still gets a file of its own.
            config.MaxPageSize = 2;
            Assert.Equal(new[] { 1, 2, 3 }, new AutoMerger(new PdfPageMerger(), config).AutoMerge(docs).Select(x => Pages(x.Data)));
        }

        /// <summary>
        /// A test converter that records each file name it is given and returns a preset result.
        /// </summary>
        class Converter : IConverter
        {
            public byte[] Result;
            public List<string> Files = new List<string>();
            public byte[] Convert(byte[] data, string filename) { Files.Add(filename); return Result; }
        }

        [Fact]
        public void MergerConvertsWhatIsNoPdfAndRejectsUnreadableConversions()
        {
            var converter = new Converter { Result = Pdf(2) };
            var merger = new PdfMergerFactory(converter).Create();
            // A readable .pdf is kept without calling the converter.
            merger.AddDocument(Pdf(1), "a.pdf");
            // A .docx is always converted, here to the preset 2-page PDF.
            merger.AddDocument(new byte[] { 1, 2 }, "b.docx");
            Assert.Equal(new[] { "b.docx" }, converter.Files);
            // One page plus the two pages from the conversion.
            Assert.Equal(3, Pages(merger.MergeDocuments()));

            converter.Result = new byte[] { 1 };
            // The bytes { 3 } are no readable PDF despite the .pdf name, so they are converted,
            // and the unreadable result { 1 } is rejected.
            var e = Assert.Throws<UnvalidPdfException>(() => merger.AddDocument(new byte[] { 3 }, "c.pdf"));
            // The exception holds the converted bytes, not the input.
            Assert.Equal(converter.Result, e.Bytes);
        }

        [Fact]
        public void CloudConvertV1PostsFileAndMapsErrors()
        {
            var status = 200;
            string body = null;
            // The handler records the last request body and answers with the chosen status only on
            // /api/convert; any other path gets 404.
            using (var server = new LocalServer(c => { body = LocalServer.Body(c); LocalServer.Reply(c, c.Request.Url.AbsolutePath == "/api/convert" ? status : 404, "pdf"); }))
            {
                var converter = new CloudConvertConverterV1(server.Url + "api", "key");
                // The server's "pdf" reply is returned unchanged as the result.
                Assert.Equal("pdf", System.Text.Encoding.UTF8.GetString(converter.Convert(new byte[] { 65 }, "x.docx")));
                Assert.Contains("\"inputformat\":\"docx\"", body);
                // QQ== is the base64 form of the single byte 65.
                Assert.Contains("\"file\":\"QQ==\"", body);
                status = 402;
                // 402 maps to the minutes-used-up exception.
                Assert.Throws<CloudConvertMinutesUsedUpException>(() => converter.Convert(new byte[] { 65 }, "x.docx"));
                status = 422;
                // Any other error status gives CloudConvertFailedException.
                var e = Assert.Throws<CloudConvertFailedException>(() => converter.Convert(new byte[] { 65 }, "x.docx"));
                Assert.Contains("x.docx", e.RequestData);
                // requestData names the file but does not hold the API key.
                Assert.DoesNotContain("key", e.RequestData);
            }
        }

        [Fact]
        public void CloudConvertV2RunsJobAndDownloadsExport()
        {
            var finished = true;
            LocalServer server = null;
            // server is declared first so the handler can put the server's own URL into the export
            // result.
            server = new LocalServer(c =>
            {
                var path = c.Request.Url.AbsolutePath;
                // Job creation is accepted only with the bearer token and a body that holds the
                // convert task's output_format.
                if (path == "/api/jobs" && c.Request.Headers["Authorization"] == "Bearer key" && LocalServer.Body(c).Contains("\"output_format\":\"pdf\""))
                    LocalServer.Reply(c, 201, "{\"data\":{\"id\":\"j1\"}}");
                else if (path == "/sync/jobs/j1")
                    LocalServer.Reply(c, 200, finished
                        ? "{\"data\":{\"id\":\"j1\",\"status\":\"finished\",\"tasks\":[{\"name\":\"export\",\"status\":\"finished\",\"result\":{\"files\":[{\"url\":\"" + server.Url + "file\"}]}}]}}"
                        : "{\"data\":{\"id\":\"j1\",\"status\":\"error\",\"tasks\":[{\"name\":\"convert\",\"status\":\"error\",\"message\":\"bad file\"}]}}");
                else if (path == "/file")
                    LocalServer.Reply(c, 200, "pdf");
                else
                    LocalServer.Reply(c, 400, "");
            });
            using (server)
            {
                var converter = new CloudConvertConverterV2(new CloudConvertV2Api("key", server.Url + "api", server.Url + "sync"));
                Assert.Equal("pdf", System.Text.Encoding.UTF8.GetString(converter.Convert(new byte[] { 65 }, "x.png")));
                // The sync endpoint now reports a job that ended with a failed convert task, and
                // that task's message must reach the exception.
                finished = false;
                Assert.Contains("bad file", Assert.Throws<CloudConvertFailedException>(() => converter.Convert(new byte[] { 65 }, "x.png")).Message);
            }
        }
    }
}
