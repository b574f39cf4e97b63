/*
 * Describes one internal comment update to be written back to the external system, keyed by the
 * external workorder id it references.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderComments
{
    public class AddWorkorderCommentDto : IAddWorkorderCommentDto
    {
        private readonly IExternalWorkorderCommentUpdatesModelResult _comment;
        private readonly ISynchronizeMelroroWorkorderCommentsConfig _config;

        /// <summary>
        /// Uses the external salesman id from config slot 6.
        /// </summary>
        public int? SalesmanId => _config.ExternalSalesmanId;
        /// <summary>
        /// The update's ExternalReference string is converted with ToInt to give the external
        /// workorder id.
        /// </summary>
        public int WorkorderId => _comment.ExternalReference.ToInt();
        public string Comment => $"{_comment.CommentBy}: {_comment.Comment}";

        public AddWorkorderCommentDto(IExternalWorkorderCommentUpdatesModelResult comment, ISynchronizeMelroroWorkorderCommentsConfig config)
        {
            _comment = comment;
            _config = config;
        }        
    }
}
