using System.IO;
using System.Text;
using UtfUnknown;

namespace ZalsaLio.Core.SharedKernel.File
{
    public static class FileEncoding
    {
        /// <summary>
        /// Detects the encoding from the BOM or the bytes (UTF.Unknown); the fallback when none is found.
        /// </summary>
        public static Encoding DetectFileEncoding(Stream stream, Encoding defaultIfNotDetected) =>
            CharsetDetector.DetectFromStream(stream).Detected?.Encoding ?? defaultIfNotDetected;
    }
}
