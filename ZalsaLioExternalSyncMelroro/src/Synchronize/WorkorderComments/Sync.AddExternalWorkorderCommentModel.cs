/*
 * Describes one comment fetched from the external system so the workorder service can add it
 * internally, flagged as system generated.
 */
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.ExternalSync.Melroro.ValbeTra;
using ZalsaLio.Core.Types.Extensions.String;

namespace ZalsaLio.ExternalSync.Melroro.Synchronize.WorkorderComments
{
    public class AddExternalWorkorderCommentModel : IAddExternalWorkorderCommentModel
    {
        private readonly WorkorderCommentsDtoResult _comment;
        private readonly ISynchronizeMelroroWorkorderCommentsConfig _config;

        public string ExternalSystem => _config.ExternalSystemName ?? Configuration.DefaultExternalSystem;
        public string ExternalReference => _comment.Id.ToString();
        /// <summary>
        /// Author and text are joined, e.g. CommentBy "Tech" and Comment "Done" give "Tech: Done".
        /// </summary>
        public string Comment => $"{_comment.CommentBy}: {_comment.Comment}";
        /// <summary>
        /// Comes from config slot 5 (InternalSalesmanId), while the outgoing comment DTO uses slot
        /// 6.
        /// </summary>
        public int? SalesmanId => _config.InternalSalesmanId;
        public bool SystemGenerated => true;

        public AddExternalWorkorderCommentModel(WorkorderCommentsDtoResult comment, ISynchronizeMelroroWorkorderCommentsConfig config)
        {
            _comment = comment;
            _config = config;
        }
    }
}
