/*
 * Maps the attachment table, named by its Table attribute, to an entity that holds a file's name,
 * content type and raw bytes.
 */
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("attachment")]
    public class Attachment
    {
        public int id { get; set; }
        public string str_filename { get; set; }
        public string str_contenttype { get; set; }
        public byte[] bin_attachment { get; set; }
    }
}
