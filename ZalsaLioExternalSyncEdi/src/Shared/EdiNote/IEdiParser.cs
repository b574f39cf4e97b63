/*
 * Parses raw input into an Edi; false signals that the input was not understood.
 */
namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    public interface IEdiParser
    {
        bool TryParse(string input, out Edi edi);
    }
}
