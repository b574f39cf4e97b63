/*
 * Splits one EDIFACT line on ':' into segments that are read by position; Identifier is the first
 * segment's text.
 */
using System.Linq;

namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    public class EdiFactPart
    {
        private readonly EdiFactSegment[] _segments;
        public string Identifier => _segments.FirstOrDefault()?.Segment;

        private EdiFactPart(EdiFactSegment[] segments)
        {
            _segments = segments;
        }

        public static EdiFactPart Parse(string line)
        {
            // Every ':' splits, so "A+1:B+2" gives the segments "A+1" and "B+2".
            return new EdiFactPart(line.Split(':').Select(x => new EdiFactSegment(x)).ToArray());
        }

        public EdiFactSegment Segment(int position)
        {
            // A position past the end returns null instead of throwing.
            return _segments.Length > position ? _segments[position] : null;
        }
    }

}
