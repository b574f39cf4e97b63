/*
 * Contract that maps a stored string back to its readable form.
 */
namespace ZalsaLio.Core.Types.DecryptedString
{
    public interface IDecryption
    {
        string Decrypt(string input);
    }
}
