/*
 * Carries one comment update for an externally referenced work order: its reference, the comment
 * text, the author and an integer Id.
 */
namespace ZalsaLio.Infrastructure.Workorder;

using Core.Infrastructure.Workorder;

public class ExternalWorkorderCommentUpdatesDtoResult : IExternalWorkorderCommentUpdatesDtoResult
{
  public string? ExternalReference { get; set; }

  public string? Comment { get; set; }

  public string? CommentBy { get; set; }

  public int Id { get; set; }
}
