using ZalsaLio.ExternalSync.Zenvatra.Import.Models;

namespace ZalsaLio.ExternalSync.Zenvatra.Interfaces
{
    /// <summary>
    /// Interface defining the parser for zenvaTra Edi.
    /// </summary>
    public interface IZenvatraEdiParser
    {
        /// <summary>
        /// Parses input into EdiNote
        /// </summary>
        /// <param name="input">Input value</param>
        /// <param name="edi">Edi note</param>
        bool TryParse(string input, out EdiNoteDto edi);
    }
}
