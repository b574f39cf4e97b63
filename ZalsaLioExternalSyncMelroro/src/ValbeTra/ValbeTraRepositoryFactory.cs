using Microsoft.Extensions.Logging;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class ValbeTraRepositoryFactory : IValbeTraRepositoryFactory
    {
        private readonly ILogger<ValbeTraRepository> _logger;

        public ValbeTraRepositoryFactory(ILogger<ValbeTraRepository> logger)
        {
            _logger = logger;
        }

        /// <summary>
        /// A null api throws before either repository is created.
        /// </summary>
        public IValbeTraRepository Create(string api, string username, string password)
        {
            // Only an address that starts with "https" gets the web service repository. Anything
            // else, plain "http" included, gets MelroroDatabaseApiRepository, which takes no
            // logger.
            if (api.StartsWith("https"))
            {
                return new ValbeTraRepository(api, username, password, _logger);
            }
            return new MelroroDatabaseApiRepository(api, username, password);
        }
    }
}
