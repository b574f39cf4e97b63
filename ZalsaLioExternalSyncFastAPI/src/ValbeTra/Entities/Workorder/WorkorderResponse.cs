/*
 * Work order that ValbeTra returns after import, carrying only its numeric Id.
 */
namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Entities.Workorder;

public class WorkorderResponse
{
    public int Id { get; set; }
}
