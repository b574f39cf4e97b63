/*
 * Collects an email's sender, subject, bodies, receivers and attachments for an import log;
 * receivers and attachments are only appended through the Add methods.
 */
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Core.Types.__EmailLog
{
	public class ImportEmailLog
	{
		private List<string> _receivers;
		private List<Attachment> _attachments;

		public string From { get; set; }
		public string Subject { get; set; }
		public string Html { get; set; }
		public string CleanText { get; set; }

		/// <summary>
		/// Each read returns a new array copy, so changing it does not affect the log.
		/// </summary>
		public string[] Receivers => _receivers.ToArray();
		public Attachment[] Attachments => _attachments.ToArray();

		public ImportEmailLog()
		{
			_receivers = new List<string>();
			_attachments = new List<Attachment>();
		}

		/// <summary>
		/// Calling with no arguments adds nothing; receivers accumulate across calls, duplicates
		/// included.
		/// </summary>
		public void AddReceivers(params string[] receivers)
		{
			_receivers.AddRange(receivers);
		}

		public void AddAttachments(params Attachment[] attachments)
		{
			_attachments.AddRange(attachments);
		}

		public class Attachment
		{
			public byte[] Data { get; set; }
			public string Cid { get; set; }
			public string ContentType { get; set; }
			public string FileName { get; set; }
		}
	}
}
