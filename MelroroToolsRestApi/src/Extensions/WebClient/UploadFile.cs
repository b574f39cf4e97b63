/*
 * An in-memory file part for a multipart upload. The bytes are wrapped in a MemoryStream that the
 * upload copies from, and disposing the object disposes that stream.
 */
using Melroro.Tools.RestApi.Interfaces;
using System.IO;

namespace Melroro.Tools.RestApi.Extensions.WebClient
{
    public class UploadFile : IUploadFile
    {
        public UploadFile(string formName, string filename, byte[] bytes, string contentType = "application/octet-stream")
        {
            FormName = formName;
            Filename = filename;
            ContentType = contentType;
            // The upload reads from the stream's current position, so one instance's bytes are
            // sent only once.
            Stream = new MemoryStream(bytes);
        }
        public string FormName { get; }
        public string Filename { get; }
        public string ContentType { get; }
        public Stream Stream { get; }
        public void Dispose()
        {
            Stream.Dispose();
        }
    }
}
