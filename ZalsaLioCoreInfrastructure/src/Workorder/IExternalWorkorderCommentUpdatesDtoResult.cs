/*
 * One comment row returned by GetExternalWorkorderCommentsUpdates and GetLatestSystemComment in
 * the repository.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IExternalWorkorderCommentUpdatesDtoResult
    {
        string ExternalReference { get; }
        string Comment { get; }
        string CommentBy { get; }
        int Id { get; }
    }
}
