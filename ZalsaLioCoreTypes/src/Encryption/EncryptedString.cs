/*
 * Wraps a plain string and exposes a form transformed by the chosen IEncryption, recomputed on
 * each read. It also exposes an uppercase hex MD5 digest of that transformed form. When no
 * IEncryption is given, Encryption.Default is used.
 */
using System.Security.Cryptography;
using System.Text;

namespace ZalsaLio.Core.Types.Encryption
{
    public class EncryptedString
    {
        private readonly string _value;
        private readonly IEncryption _encryption;

        public string EncryptedValue => _encryption.Encrypt(_value);
        public string MD5Value => GetMD5(_encryption.Encrypt(_value));

        public EncryptedString(string value, IEncryption encryption = null)
        {
            _value = value;
            _encryption = encryption ?? Encryption.Default;
        }

        /// <summary>
        /// ASCII encoding replaces characters above 127 with '?' before hashing. Each of the 16
        /// digest bytes becomes two hex digits, giving 32 characters.
        /// </summary>
        private static string GetMD5(string input)
        {
            using (MD5 md5Hash = MD5.Create())
            {
                byte[] data = md5Hash.ComputeHash(Encoding.ASCII.GetBytes(input));
                StringBuilder sBuilder = new StringBuilder();
                foreach (byte b in data)
                {
                    sBuilder.Append(b.ToString("X2"));
                }

                return sBuilder.ToString();
            }
        }
    }
}
