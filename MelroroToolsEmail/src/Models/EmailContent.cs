using System.Collections.Generic;

namespace Melroro.Tools.Email.Models
{
    /// <summary>A built e-mail: the HTML body, its plain-text twin and the files to attach.</summary>
    public class EmailContent
    {
        public string Html { get; set; }
        public string CleanText { get; set; }
        public List<Attachment> Attachments { get; set; } = new List<Attachment>();
    }
}
