/*
 * Request body that Sync.InvokeSync builds and posts, carrying only the sync id.
 */
namespace Melroro.ApiClient.Api.Entities.Sync.Commands.InvokeSync;

public class InvokeSyncCommand
{
    public int Id { get; set; }
}
