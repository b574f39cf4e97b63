/*
 * Outcomes of a workorder import. Undefined is first, so default(ImportResult) equals Undefined.
 */
namespace Melroro.ApiClient.Api.Entities.Workorder.Commands.Import;

public enum ImportResult
{
    Undefined,
    Unmodified,
    Modified,
    Created,
    Rejected
}
