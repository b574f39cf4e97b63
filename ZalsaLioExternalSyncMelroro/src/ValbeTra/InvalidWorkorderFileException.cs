/*
 * Exception whose message carries the path from which no workorder id could be parsed.
 */
using System;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    [Serializable]
    public class InvalidWorkorderFileException : Exception
    {
        public InvalidWorkorderFileException(string path)
            : base($"Unable to parse workorder id from path {path}")
        {
        }
    }
}
