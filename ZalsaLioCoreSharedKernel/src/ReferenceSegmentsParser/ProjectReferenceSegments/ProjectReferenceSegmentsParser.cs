/*
 * Adapts the project segments parser to the reference parser interface by wrapping its result in a
 * reference result that never carries a work order id.
 */
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Types.ReferenceSegments;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser.ProjectReferenceSegments
{
    public class ProjectReferenceSegmentsParser : IReferenceSegmentsParser
    {
        private readonly IProjectSegmentsParser _projectParser;

        public ProjectReferenceSegmentsParser(IProjectSegmentsParser projectParser)
        {
            _projectParser = projectParser;
        }

        public bool TryParse(string reference, out IReferenceSegments segments)
        {
            var projectSegments = _projectParser.Parse(reference);
            segments = new ProjectSegmentsReferenceResult(projectSegments);
            // The wrapper is always created, so this returns true for any input, including empty
            // input that parsed to empty segments. Inside UnknownReferenceSegmentsParser that
            // success ends the search.
            return segments != null;
        }

        public class ProjectSegmentsReferenceResult : IReferenceSegments, IProjectSegments
        {
            /// <summary>
            /// The getters read through to the wrapped segments on every access.
            /// </summary>
            private readonly IProjectSegments _projectSegments;
            
            public int Project0 => _projectSegments.Project0;

            public int Project1 => _projectSegments.Project1;

            public int Project2 => _projectSegments.Project2;
            
            public int? WorkorderId => default;

            public ProjectSegmentsReferenceResult(IProjectSegments projectSegments)
            {
                _projectSegments = projectSegments;
            }
        }
    }
}
