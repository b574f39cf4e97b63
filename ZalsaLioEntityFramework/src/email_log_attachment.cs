/*
 * Entity for one file attached to a logged email: raw bytes, file name, content type and a content
 * id string, tied to its email_log by a non-nullable id.
 */
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class email_log_attachment {
		public int id { get; set; }
		/// <summary>
		/// Non-nullable, so an unset value is 0 rather than null.
		/// </summary>
		public int int_email_log_id { get; set; }
		public byte[] bin_data { get; set; }
		public string str_filename { get; set; }
		public string str_contenttype { get; set; }
		public string str_cid { get; set; }
	}
}
