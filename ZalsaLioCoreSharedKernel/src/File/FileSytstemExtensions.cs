/*
 * Detects a file's text encoding through the IFileSystem abstraction and returns the given default
 * when FileEncoding finds none.
 */
using System.IO.Abstractions;
using System.Text;

namespace ZalsaLio.Core.SharedKernel.File
{
    public static class FileSytstemExtensions
    {
        public static Encoding DetectFileEncoding(this IFileSystem fileSystem, string inputFilename, Encoding defaultIfNotDetected = null) {
            // Opens the file read-only with a 128 KiB buffer, and lets other handles read, write
            // or delete it meanwhile.
            using (var inputFileStream = fileSystem.FileStream.Create(inputFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read | System.IO.FileShare.Write | System.IO.FileShare.Delete, 128 * 1024))
            {
                return FileEncoding.DetectFileEncoding(inputFileStream, null) ?? defaultIfNotDetected;
            }
        }
    }
}
