/*
 * Input to IValbeTraRepository.AddWorkorderComment, where SalesmanId may be null.
 */
namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public interface IAddWorkorderCommentDto
    {
        int? SalesmanId { get; }
        int WorkorderId { get; }
        string Comment { get; }
    }
}
