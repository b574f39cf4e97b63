/*
 * Contract that creates a parser provider for an input and pattern; unlike IParserFactory, it has
 * no AppliesTo test.
 */
namespace ZalsaLio.ExternalSync.MailParser.Interfaces
{
    public interface IParserStrategy
    {
        IParserProvider Create(string input, string pattern);
    }
}
