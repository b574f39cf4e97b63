/*
 * Reads the bankgiro and postgiro values from "first,second". Empty input or any other number of
 * comma parts, such as "1,2,3", leaves both null, and the parts are not trimmed.
 */
namespace ZalsaLio.ExternalSync.VismaNet
{
    public class PaymentMethodConfiguration
    {
        public string Bankgiro { get; }

        public string Postgiro { get; }

        public PaymentMethodConfiguration(string commaSeparatedConfig)
        {
            if (string.IsNullOrEmpty(commaSeparatedConfig))
            {
                return;
            }

            var parts = commaSeparatedConfig.Split(',');

            if (parts.Length != 2)
            {
                return;
            }

            Bankgiro = parts[0];

            Postgiro = parts[1];
        }
    }
}
