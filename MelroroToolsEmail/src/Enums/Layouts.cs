namespace Melroro.Tools.Email.Enums
{
    /// <summary>The frame an e-mail body is put in.</summary>
    public enum Layouts
    {
        Plain,
        EmailClean,
        Logo,
    }
}
