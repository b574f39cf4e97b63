/*
 * Resolves a work order reference in three steps. It takes the first run of digits as an id, loads
 * the segments for that work order from the repository, and wraps them in a result exposing the
 * project segments and the work order id.
 */
using System.Text.RegularExpressions;
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Types.ReferenceSegments;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser.WorkorderReferenceSegments
{
    public class WorkorderReferenceSegmentsParser : IReferenceSegmentsParser
    {
        private readonly IWorkorderRepository _repository;
        
        public WorkorderReferenceSegmentsParser(IWorkorderRepository repository)
        {
            _repository = repository;
        }

        public bool TryParse(string reference, out IReferenceSegments segments)
        {
            segments = null;

            if (string.IsNullOrEmpty(reference))
            {
                return false;
            }
            
            // Only the first digit run is used, so "WO-00123-7" looks up "00123", passed as a
            // string with its leading zeros kept.
            var match = Regex.Match(reference, @"\d+");
            if (!match.Success)
            {
                return false;
            }
            
            segments = _repository.FindById(match.Value);
            // An unknown id fails with segments null, letting UnknownReferenceSegmentsParser move
            // on to the next parser.
            if (segments == null)
            {
                return false;
            }

            // The repository result is wrapped so callers receive this parser's own result type.
            segments = new WorkorderSegmentsReferenceResult(segments);
            return segments != null;
        }

        /// <summary>
        /// The project getters read the wrapped segments, whose type IReferenceSegments already
        /// includes IProjectSegments.
        /// </summary>
        public class WorkorderSegmentsReferenceResult : IReferenceSegments, IProjectSegments
        {
            private readonly IReferenceSegments _referenceSegments;
            
            public int Project0 => _referenceSegments.Project0;

            public int Project1 => _referenceSegments.Project1;

            public int Project2 => _referenceSegments.Project2;

            public int? WorkorderId => _referenceSegments.WorkorderId;

            public WorkorderSegmentsReferenceResult(IReferenceSegments referenceSegments)
            {
                _referenceSegments = referenceSegments;
            }
        }
    }
}
