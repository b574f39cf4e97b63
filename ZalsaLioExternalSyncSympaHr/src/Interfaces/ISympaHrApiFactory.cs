/*
 * Creates an ISympaHrApi client from a base URL and credentials.
 */
namespace ZalsaLio.ExternalSync.SympaHr.Interfaces
{
    public interface ISympaHrApiFactory
    {
        ISympaHrApi Create(string baseUrl, string username, string password);
    }
}
