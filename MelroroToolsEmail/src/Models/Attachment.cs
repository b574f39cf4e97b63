namespace Melroro.Tools.Email.Models
{
    public class Attachment
    {
        /// <summary>Content id for inline use (src="cid:..."), null for a plain attachment.</summary>
        public string Cid { get; set; }
        public string FileName { get; set; }
        public string ContentType { get; set; }
        public byte[] Data { get; set; }
    }
}
