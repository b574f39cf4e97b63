/*
 * Holds a raw string and decrypts it on every read of DecryptedValue through the given
 * IDecryption; with none given, the value passes through unchanged.
 */
namespace ZalsaLio.Core.Types.DecryptedString
{
    public class DecryptedString
    {
        private readonly string _value;
        private readonly IDecryption _decryption;

        public string DecryptedValue => _decryption.Decrypt(_value);

        public DecryptedString(string value, IDecryption decryption = null)
        {
            _value = value;
            _decryption = decryption ?? Decryption.None;
        }
    }
}
