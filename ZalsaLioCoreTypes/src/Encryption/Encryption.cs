/*
 * Each property returns a new instance on every access. Default and Password both give SHA-256
 * hashing, and None passes text through.
 */
namespace ZalsaLio.Core.Types.Encryption
{
    public struct Encryption
    {
        public static IEncryption Default => new SHA256ManagedEncryption();
        public static IEncryption Password => new SHA256ManagedEncryption();
        public static IEncryption None => new NoneEncryption();
    }
}
