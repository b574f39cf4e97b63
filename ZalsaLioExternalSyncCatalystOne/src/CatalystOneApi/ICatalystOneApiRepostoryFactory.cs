/*
 * Builds a repository from a model carrying the base URL and credentials.
 */
namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi
{
    public interface ICatalystOneApiRepostoryFactory
    {
        ICatalystOneApiRepostory Create(ICatalystOneApiFactoryModel factoryModel);
    }
}
