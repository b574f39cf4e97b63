/*
 * Error body that ValbeTra sends with a 500 status, read by ValbeTraClient.
 */
namespace ZalsaLio.ExternalSync.FastAPI.ValbeTra.Shared;

public class InternalServerErrorResponse
{
    public int StatusCode { get; set; }
    public string Message { get; set; }
}
