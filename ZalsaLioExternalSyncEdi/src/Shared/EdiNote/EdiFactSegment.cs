/*
 * Holds one segment's text and splits it into values on each call to Value.
 */
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    public class EdiFactSegment
    {
        private readonly string _segment;
        public string Segment => _segment;

        public EdiFactSegment(string segment)
        {
            _segment = segment;
        }

        public string Value(int position)
        {
            // Splits on a '+' not preceded by '?', and on "??". For example, "A+B?+C" yields "A"
            // and "B?+C", and the Replace turns the second into "B+C".
            var segments = Regex.Split(_segment, @"(?<!\?)\+|\?\?");
            if (segments.Length <= position)
            {
                // A position past the end returns null instead of throwing.
                return null;
            }

            return segments[position].Replace("?+", "+");
        }
    }
}
