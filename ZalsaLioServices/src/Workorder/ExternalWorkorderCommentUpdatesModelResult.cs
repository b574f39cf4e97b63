/*
 * Presents one comment from an IExternalWorkorderCommentUpdatesDtoResult as an
 * IExternalWorkorderCommentUpdatesModelResult, reading its external reference, text, id and author
 * from the wrapped result on each access.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class ExternalWorkorderCommentUpdatesModelResult : IExternalWorkorderCommentUpdatesModelResult
    {
        private readonly IExternalWorkorderCommentUpdatesDtoResult _comment;

        public string ExternalReference { get { return _comment.ExternalReference; } }
        public string Comment { get { return _comment.Comment; } }
        public int Id { get { return _comment.Id; } }
        public string CommentBy { get { return _comment.CommentBy; } }

        public ExternalWorkorderCommentUpdatesModelResult(IExternalWorkorderCommentUpdatesDtoResult comment)
        {
            _comment = comment;
        }
    }
}
