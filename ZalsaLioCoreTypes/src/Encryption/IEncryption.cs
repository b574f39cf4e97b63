/*
 * Contract mapping an input string to an output string; here it is implemented by hashing,
 * pass-through and a key shift.
 */
namespace ZalsaLio.Core.Types.Encryption
{
    public interface IEncryption
    {
        string Encrypt(string input);
    }
}
