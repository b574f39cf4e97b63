/*
 * Identity transformation: Encrypt returns its input unchanged.
 */
namespace ZalsaLio.Core.Types.Encryption
{
    public class NoneEncryption : IEncryption
    {
        public string Encrypt(string input)
        {
            return input;
        }
    }
}
