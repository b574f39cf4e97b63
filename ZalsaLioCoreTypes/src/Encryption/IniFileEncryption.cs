namespace ZalsaLio.Core.Types.Encryption
{
    /// <summary>
    /// Writes melroro.ini as IniFileDecryption reads it: the same key, the other direction.
    /// </summary>
    public class IniFileEncryption : SimpleEncryption
    {
        public IniFileEncryption()
            : base("INI_FILE_DECRYPTION_KEY")
        {
        }
    }
}
