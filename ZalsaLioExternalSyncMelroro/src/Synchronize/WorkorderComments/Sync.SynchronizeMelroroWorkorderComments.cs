/*
 * Synchronises workorder comments in both directions in one run. Comments new in the external
 * system are added internally. Internal comment updates are written to the external system.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using System.Linq;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderComments
{
    public class SynchronizeMelroroWorkorderComments : BaseExternalSync
    {
        private readonly IValbeTraRepository _valbeTraRepository;
        private readonly IWorkorderService _workorderService;
        private readonly ISynchronizeMelroroWorkorderCommentsConfig _config;

        public SynchronizeMelroroWorkorderComments(IValbeTraRepository valbeTraRepository, IWorkorderService workorderService, ISynchronizeMelroroWorkorderCommentsConfig config)
        {
            _valbeTraRepository = valbeTraRepository;
            _workorderService = workorderService;
            _config = config;
        }

        public override IExternalSyncResult Run()
        {
            // Both lists are materialised before any write, so comments added in the first loop
            // cannot change what the second loop sends in this run.
            var comments = _valbeTraRepository.GetNewWorkorderComments(new NewWorkorderCommentsDto(_config)).ToList();
            var commentUpdates = _workorderService.GetExternalWorkorderCommentUpdates(new ExternalWorkorderCommentUpdatesModel(_config)).ToList();

            // Returns NoChanges only when both directions are empty; one non-empty list is enough
            // to proceed.
            if(!comments.Any() && !commentUpdates.Any())
                return NoChanges();

            foreach (var comment in comments) 
            {
                _workorderService.AddComment(new AddExternalWorkorderCommentModel(comment, _config));
            }

            foreach (var commentUpdate in commentUpdates)
            {
                _valbeTraRepository.AddWorkorderComment(new AddWorkorderCommentDto(commentUpdate, _config));
            }

            // Reported whenever either list had items; individual write results are not checked.
            return CompletedWithChanges();
        }
    }
}
