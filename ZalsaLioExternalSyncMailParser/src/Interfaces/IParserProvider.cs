/*
 * Contract for parsing an input string into a value of type T, with the returned bool telling
 * whether parsing succeeded.
 */
namespace ZalsaLio.ExternalSync.MailParser.Interfaces
{
    public interface IParserProvider
    {
        bool TryParse<T>(string input, out T result);
    }
}
