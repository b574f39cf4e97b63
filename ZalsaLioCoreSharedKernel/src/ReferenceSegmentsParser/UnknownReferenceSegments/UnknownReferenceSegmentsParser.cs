/*
 * Tries several reference parsers in array order and returns the first successful result.
 */
using ZalsaLio.Core.Types.ReferenceSegments;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser.UnknownReferenceSegments
{
    public class UnknownReferenceSegmentsParser : IReferenceSegmentsParser
    {
        private readonly IReferenceSegmentsParser[] _segmentParsers;

        public UnknownReferenceSegmentsParser(IReferenceSegmentsParser[] segmentParsers)
        {
            _segmentParsers = segmentParsers;
        }

        public bool TryParse(string reference, out IReferenceSegments segments)
        {
            segments = null;

            foreach (var parser in _segmentParsers)
            {
                // Null entries are skipped. Each attempt overwrites segments, so on false it holds
                // whatever the last tried parser left there.
                if (parser?.TryParse(reference, out segments) == true)
                {
                    return true;
                }
            }

            return false;
        }
    }
}
