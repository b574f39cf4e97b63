/*
 * Adds a comment to a workorder by int id, with an optional salesman and a system-generated flag.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder;

public interface IAddWorkorderCommentDto
{
    int Id { get; }
    string Comment { get; }
    int? Salesman { get; }
    bool SystemGenerated { get; }
}
