/*
 * Builds a new repository on every call, binding it to the given model's base URL and credentials.
 */
namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi
{
    public class CatalystOneApiRepostoryFactory : ICatalystOneApiRepostoryFactory
    {
        public ICatalystOneApiRepostory Create(ICatalystOneApiFactoryModel factoryModel)
        {
            return new CatalystOneApiRepostory(factoryModel);
        }
    }
}
