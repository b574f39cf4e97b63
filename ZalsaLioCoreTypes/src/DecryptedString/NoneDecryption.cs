/*
 * Pass-through decryption that returns its input unchanged, so DecryptedString yields the stored
 * value.
 */
namespace ZalsaLio.Core.Types.DecryptedString
{
    public class NoneDecryption : IDecryption
    {
        public string Decrypt(string input)
        {
            return input;
        }
    }
}
