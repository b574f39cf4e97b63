/*
 * Plugs work order reference parsing into the reference parser strategy. It claims only
 * ReferenceType.WorkOrder and creates parsers bound to the injected work order repository.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser.WorkorderReferenceSegments
{
    public class WorkorderReferenceSegmentsParserFactory : IReferenceSegmentParserFactory
    {
        private readonly IWorkorderRepository _workorderRepository;
        
        public WorkorderReferenceSegmentsParserFactory(IWorkorderRepository workorderRepository)
        {
            _workorderRepository = workorderRepository;
        }

        public bool AppliesTo(ReferenceType referenceType) => referenceType == ReferenceType.WorkOrder;

        /// <summary>
        /// Each call creates a new parser, and all of them share one repository instance.
        /// </summary>
        public IReferenceSegmentsParser Create()
        {
            return new WorkorderReferenceSegmentsParser(_workorderRepository);
        }
    }
}
