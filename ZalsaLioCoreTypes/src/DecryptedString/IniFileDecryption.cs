/*
 * A SimpleDecryption bound to one fixed key; IniFileString relies on it.
 */
namespace ZalsaLio.Core.Types.DecryptedString
{
    public class IniFileDecryption : SimpleDecryption
    {
        public IniFileDecryption()
            : base("INI_FILE_DECRYPTION_KEY")
        {
        }
    }
}
