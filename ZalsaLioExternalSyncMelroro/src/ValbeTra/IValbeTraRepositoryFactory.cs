/*
 * Builds an IValbeTraRepository from an api string, username and password, given once.
 */
namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public interface IValbeTraRepositoryFactory
    {
        IValbeTraRepository Create(string api, string username, string password);
    }
}
