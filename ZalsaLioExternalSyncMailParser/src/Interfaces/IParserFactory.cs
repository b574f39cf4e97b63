/*
 * Contract for a parser factory that says whether it handles an input and pattern, and creates a
 * provider for them.
 */
namespace ZalsaLio.ExternalSync.MailParser.Interfaces
{
    public interface IParserFactory
    {
        bool AppliesTo(string input, string pattern);
        IParserProvider Create(string input, string pattern);
    }
}
