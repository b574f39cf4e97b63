/*
 * Email payload that Json.NET serializes as Postmark's send body, using the property names as the
 * JSON field names. Attachments starts as an empty list, so AddAttachment can append to it without
 * a null check.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Postmark.ApiClient.Models
{
    /// <summary>The body of Postmark's POST /email.</summary>
    public class PostmarkMessage
    {
        public string From { get; set; }
        public string To { get; set; }
        public string Cc { get; set; }
        public string Bcc { get; set; }
        public string Subject { get; set; }
        public string TextBody { get; set; }
        public string HtmlBody { get; set; }
        public bool TrackOpens { get; set; }
        public List<PostmarkMessageAttachment> Attachments { get; set; } = new List<PostmarkMessageAttachment>();

        /// <summary>
        /// The raw bytes are base64-encoded because Content travels as JSON text; a null content
        /// array makes Convert throw.
        /// </summary>
        public void AddAttachment(byte[] content, string fileName, string contentType, string contentId)
        {
            Attachments.Add(new PostmarkMessageAttachment { Content = Convert.ToBase64String(content), Name = fileName, ContentType = contentType, ContentID = contentId });
        }
    }

    public class PostmarkMessageAttachment
    {
        public string Name { get; set; }
        public string Content { get; set; }
        public string ContentType { get; set; }
        public string ContentID { get; set; }
    }
}
