/*
 * Adds a workorder comment found by external system and reference instead of an internal id.
 * Salesman is optional.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder;

public interface IAddExternalWorkorderCommentDto
{
    string ExternalSystem { get; }
    string ExternalReference { get; }
    string Comment { get; }
    int? Salesman { get; }
    bool SystemGenerated { get; }
}
