/*
 * Pairs an upload stream with the file name to send. The FileStream overload takes the name from
 * the stream's path, so /data/a.pdf gives a.pdf. This type never disposes the stream.
 */
using System.IO;

namespace Melroro.ApiClient.Model
{
    public class FilesUploadRequest
    {
        public FilesUploadRequest(FileStream stream) : this(stream, Path.GetFileName(stream.Name))
        {
        }

        public FilesUploadRequest(Stream stream, string filename)
        {
            Stream = stream;
            Filename = filename;
        }

        public Stream Stream { get; }
        public string Filename { get; }
    }
}
