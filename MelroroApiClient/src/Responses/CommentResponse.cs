/*
 * Comment and author shapes read from API JSON; the lowercase property names bind to JSON keys by
 * name, and created is parsed to DateTime.
 */
using System;

namespace Melroro.ApiClient.Responses
{
    public class AuthorResponse
    {
        public int id { get; set; }
        public string name { get; set; }
    }
    
    public class CommentResponse
    {
        public int reference { get; set; }
        public int commentId { get; set; }
        public string content { get; set; }
        public bool isSystemComment { get; set; }
        public DateTime created { get; set; }
        public AuthorResponse author { get; set; }
    }
}
