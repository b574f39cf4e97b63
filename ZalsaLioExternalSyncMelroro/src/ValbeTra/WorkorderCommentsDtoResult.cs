/*
 * One comment row: workorder id, comment text and the commenting salesman's name.
 */
namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class WorkorderCommentsDtoResult
    {
        public int Id { get; set; }
        public string? Comment { get; set; }
        public string? CommentBy { get; set; }
    }
}
