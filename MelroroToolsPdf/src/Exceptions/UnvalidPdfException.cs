using System;

namespace Melroro.Tools.Pdf.Exceptions
{
    /// <summary>
    /// Bytes holds the file that could not be read as PDF.
    /// </summary>
    public class UnvalidPdfException : Exception
    {
        public byte[] Bytes { get; }

        public UnvalidPdfException(string message, byte[] bytes) : base(message)
        {
            Bytes = bytes;
        }
    }
}
