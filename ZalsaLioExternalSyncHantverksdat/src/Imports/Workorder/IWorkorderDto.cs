/*
 * Read-only work-order fields: order number, mark, numeric status and deleted values.
 */
namespace ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder
{
    public interface IWorkorderDto
    {
        string OrderNumber { get; }
        string Mark { get; }
        int Status { get; }
        int Deleted { get; }
    }
}
