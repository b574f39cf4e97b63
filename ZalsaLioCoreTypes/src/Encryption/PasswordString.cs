/*
 * An EncryptedString fixed to the Password setting, which is SHA-256 hashing.
 */
namespace ZalsaLio.Core.Types.Encryption
{
    public class PasswordString : EncryptedString
    {
        public PasswordString(string value) : base(value, Encryption.Password)
        {
        }
    }
}
