/*
 * Reverses a repeating-key character shift. For each input character, the code of the matching key
 * character is subtracted from its code, the result is reduced modulo 256, and it is turned back
 * into a character. Asc and Chr map between characters and codes through the current culture's
 * ANSI code page, so for codes above 127 the results depend on the thread's culture.
 * SimpleEncryption adds the key codes where this class subtracts them. Subclasses supply only the
 * key, and the static helpers keep no state.
 */
using System;
using System.Text;

namespace ZalsaLio.Core.Types.DecryptedString
{
    public abstract class SimpleDecryption : IDecryption
    {
        private readonly string _key;

        protected SimpleDecryption(string key)
        {
            _key = key;
        }

        public string Decrypt(string input)
        {
            return Decrypt(input, _key);
        }

        /// <summary>
        /// The key position cycles with i % key.Length, and 256 is added before the modulo so that
        /// a negative difference stays in 0..255. Example: input code 65 with key code 70 gives
        /// (256 + 65 - 70) % 256 = 251, which Chr then decodes through the code page. An empty key
        /// makes the modulo throw DivideByZeroException.
        /// </summary>
        private static string Decrypt(string input, string key)
        {
            var encrypted = new char[input.Length];

            for (var i = 0; i < input.Length; ++i)
            {
                encrypted[i] = Chr((256 + (Asc(input[i]) - Asc(key[i % key.Length]))) % 256);
            }

            return new string(encrypted);
        }

        /// <summary>
        /// Codes 0..127 map directly. Any other code is decoded with the culture's ANSI code page,
        /// as one byte if it fits in 0..255 and as a byte pair otherwise. Codes outside
        /// -32768..65535 throw ArgumentException, and a single-byte code page throws for codes
        /// outside 0..255.
        /// </summary>
        private static char Chr(int CharCode)
        {

            if (CharCode < System.Int16.MinValue || CharCode > System.UInt16.MaxValue)
                throw new System.ArgumentException("CharCode");
            if (CharCode >= 0 && CharCode <= 127)
                return System.Convert.ToChar(CharCode);

            try
            {
                var enc = Encoding.GetEncoding(System.Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ANSICodePage);
                if (enc.IsSingleByte)
                {
                    if (CharCode < System.Byte.MinValue || CharCode > System.Byte.MaxValue)
                        throw new System.ArgumentOutOfRangeException();
                }

                var chars = new char[2];
                var bytes = new byte[2];
                var decoder = enc.GetDecoder();

                if (CharCode >= 0 & CharCode <= System.Byte.MaxValue)
                {
                    bytes[0] = unchecked((byte)(CharCode & 0xFF));
                    decoder.GetChars(bytes, 0, 1, chars, 0);
                }
                else
                {
                    // The high byte goes first, so code 0x8140 is fed to the decoder as 0x81 then
                    // 0x40, one two-byte sequence. Only the first decoded character is returned.
                    bytes[0] = unchecked((byte)((CharCode & 0xFF00) >> 8));
                    bytes[1] = unchecked((byte)(CharCode & 0xFF));
                    decoder.GetChars(bytes, 0, 2, chars, 0);
                }

                return chars[0];
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Characters below 128 return their UTF-16 value. Other characters are encoded with the
        /// culture's ANSI code page. A single-byte page returns its one byte. A multibyte page
        /// returns a one-byte result as it is, and returns a two-byte result read as a signed
        /// 16-bit value with the lead byte high.
        /// </summary>
        private static int Asc(char String)
        {
            int AscVal = System.Convert.ToInt32(String);
            if (AscVal < 128)
                return AscVal;

            try
            {
                var enc = Encoding.GetEncoding(System.Threading.Thread.CurrentThread.CurrentCulture.TextInfo.ANSICodePage); // as Chr: Encoding.Default is UTF-8 under Mono
                var chars = new char[] { String };
                var bytes = new byte[2];

                if (enc.IsSingleByte)
                {
                    bytes = new byte[1];
                    enc.GetBytes(chars, 0, 1, bytes, 0);
                    return bytes[0];
                }

                bytes = new byte[2];
                if (enc.GetBytes(chars, 0, 1, bytes, 0) == 1)
                {
                    return bytes[0];
                }

                // BitConverter reads in machine byte order, so on little-endian hardware the swap
                // moves the lead byte into the high half. Because the read is signed, bytes 0x81,
                // 0x40 give 0x8140 - 65536 = -32448.
                if (System.BitConverter.IsLittleEndian)
                {
                    var temp = bytes[0];
                    bytes[0] = bytes[1];
                    bytes[1] = temp;
                }

                return System.BitConverter.ToInt16(bytes, 0);
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

	}
}
