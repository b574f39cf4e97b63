/*
 * Body shared by CommentsAdd and CommentsAddIfNotExists; content holds the comment text.
 */
namespace Melroro.ApiClient.Api.Entities.Workorder.Commands.AddComment;

public class CommentsAddCommand
{
    public string content { get; set; }
}
