/*
 * Entity for a document definition: a name, a template string and two access strings for creating
 * new pages and uploading files.
 */
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class document {
		public int id { get; set; }
		public string str_name { get; set; }
		public string str_template { get; set; }
		public string str_access_newpage { get; set; }
		public string str_access_fileupload { get; set; }
	}
}
