namespace Melroro.Tools.Email.Templates
{
    /// <summary>One block of an e-mail body, written both as HTML and as plain text.</summary>
    public interface ITemplate
    {
        string Html();
        string Text();
    }
}
