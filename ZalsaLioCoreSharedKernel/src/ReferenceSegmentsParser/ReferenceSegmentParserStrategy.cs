/*
 * Picks a reference segments parser for a reference type. The first factory whose AppliesTo
 * accepts the type creates it. When no factory does, a fallback is built from a fresh parser of
 * every factory and tries each in turn.
 */
using System;
using System.Linq;
using ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser.UnknownReferenceSegments;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.ReferenceSegments;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser
{
    public class ReferenceSegmentParserException : Exception
    {
        public ReferenceSegmentParserException()
        {
        }

        public ReferenceSegmentParserException(string message)
            : base(message)
        {
        }

        public ReferenceSegmentParserException(string message, Exception inner)
            : base(message, inner)
        {
        }
    }
    
    public class ReferenceSegmentParserStrategy : IReferenceSegmentParserStrategy
    {
        private readonly IReferenceSegmentParserFactory[] _factories;

        public ReferenceSegmentParserStrategy(IReferenceSegmentParserFactory[] factories)
        {
            _factories = factories;
        }

        public IReferenceSegmentsParser Create(ReferenceType referenceType)
        {
            // Array order decides which factory wins when several apply, and also the order in
            // which the fallback tries its parsers.
            return _factories.FirstOrDefault(x => x.AppliesTo(referenceType))?.Create()
                   ?? new UnknownReferenceSegmentsParser(_factories.Select(x => x.Create()).ToArray());
        }
    }
}
