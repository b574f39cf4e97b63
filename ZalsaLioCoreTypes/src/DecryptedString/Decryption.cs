/*
 * Each property returns a new IDecryption on every access: either the fixed-key ini-file scheme or
 * the pass-through one.
 */
namespace ZalsaLio.Core.Types.DecryptedString
{
    public struct Decryption
    {
        public static IDecryption IniFileDecryption => new IniFileDecryption();
        public static IDecryption None => new NoneDecryption();
    }
}
