/*
 * Plugs project reference parsing into the reference parser strategy. It claims only
 * ReferenceType.Project and creates parsers around the injected project segments parser.
 */
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser.ProjectReferenceSegments
{   
    public class ProjectReferenceSegmentParserFactory : IReferenceSegmentParserFactory
    {
        private readonly IProjectSegmentsParser _projectSegmentsParser;

        public ProjectReferenceSegmentParserFactory(IProjectSegmentsParser projectSegmentsParser)
        {
            _projectSegmentsParser = projectSegmentsParser;
        }
        
        public bool AppliesTo(ReferenceType referenceType)
        {
            return referenceType == ReferenceType.Project;
        }

        /// <summary>
        /// Each call returns a new parser, but all of them share the same project segments parser.
        /// </summary>
        public IReferenceSegmentsParser Create()
        {
            return new ProjectReferenceSegmentsParser(_projectSegmentsParser);
        }
    }
}
