/*
 * A DecryptedString whose value is always decoded with the fixed-key ini-file scheme.
 */
namespace ZalsaLio.Core.Types.DecryptedString
{
    public class IniFileString : DecryptedString
    {
        public IniFileString(string value) : base(value, Decryption.IniFileDecryption)
        {
        }
    }
}
