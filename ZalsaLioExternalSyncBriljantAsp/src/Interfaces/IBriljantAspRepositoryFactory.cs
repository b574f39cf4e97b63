/*
 * Builds a repository bound to one SOAP endpoint, set of credentials and client id.
 */
namespace ZalsaLio.ExternalSync.BriljantAsp.Interfaces;

public interface IBriljantAspRepositoryFactory
{
    IBriljantAspRepository Create(string endpoint, string username, string password, int clientId);
}
