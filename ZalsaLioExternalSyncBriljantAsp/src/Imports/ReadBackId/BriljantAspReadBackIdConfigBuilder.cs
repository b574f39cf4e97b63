/*
 * Fluent builder whose setters write into a single config object and return the builder, so calls
 * can be chained. Build returns that same instance rather than a copy, so setters called after
 * Build still change it.
 */
namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.ReadBackId
{
    public class BriljantAspReadBackIdConfigBuilder
    {
        private readonly BriljantAspReadBackIdConfig _config;

        public BriljantAspReadBackIdConfigBuilder()
        {
            _config = new BriljantAspReadBackIdConfig();
        }

        public BriljantAspReadBackIdConfigBuilder CompanyId(int? input)
        {
            _config.CompanyId = input;
            return this;
        }

        public BriljantAspReadBackIdConfigBuilder SyncId(int? input)
        {
            _config.SyncId = input;
            return this;
        }

        public BriljantAspReadBackIdConfigBuilder SoapEndpoint(string input)
        {
            _config.SoapEndpoint = input;
            return this;
        }

        public BriljantAspReadBackIdConfigBuilder SoapUsername(string input)
        {
            _config.SoapUsername = input;
            return this;
        }

        public BriljantAspReadBackIdConfigBuilder SoapPassword(string input)
        {
            _config.SoapPassword = input;
            return this;
        }

        /// <summary>
        /// Convert.ToInt32 turns a null string into 0 and throws FormatException for non-numeric
        /// text, so a bad client id fails while the config is being built.
        /// </summary>
        public BriljantAspReadBackIdConfigBuilder ClientId(string input)
        {
            _config.ClientId = System.Convert.ToInt32(input);
            return this;
        }

        public BriljantAspReadBackIdConfig Build()
        {
            return _config;
        }
    }
}
