/*
 * Request body for adding a comment, serialised as a single content field.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
	public class AddCommentCommand
	{
		[JsonPropertyName( "content" )]
		public string Content { get; set; }
	}
}
