/*
 * Hashes the input's bytes in Encoding.Default with SHA-256 and returns 64 lowercase hex
 * characters. Results for non-ASCII text therefore depend on the platform's default encoding.
 */
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace ZalsaLio.Core.Types.Encryption
{
    public class SHA256ManagedEncryption : IEncryption
    {
        public string Encrypt(string input)
        {
            SHA256Managed crypt = new SHA256Managed();
            string hash = String.Empty;
            return crypt.ComputeHash(Encoding.Default.GetBytes(input)).Aggregate(hash, (current, theByte) => current + theByte.ToString("x2"));
        }

    }
}
