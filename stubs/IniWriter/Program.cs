// Setup step of the start command, no part of the product: writes melroro.ini as the program reads it
// (TorraNor ReadMelroroIniFile, ZalsaLioContainer EncryptedIniFileProvider): line 1 the connection string, line 2 the group,
// joined by Environment.NewLine, encrypted whole with ZalsaLioCoreTypes's IniFileEncryption, in Encoding.Default, under the
// sv-SE culture the program reads it with.
// Usage: mono Melroro.IniWriter.exe PATH/melroro.ini "CONNECTION STRING" GROUP
using System;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using ZalsaLio.Core.Types.Encryption;

static class Program
{
    static void Main(string[] args)
    {
        Thread.CurrentThread.CurrentCulture = new CultureInfo("sv-SE", false);
        File.WriteAllText(args[0], new IniFileEncryption().Encrypt(args[1] + Environment.NewLine + args[2]), Encoding.Default);
    }
}
