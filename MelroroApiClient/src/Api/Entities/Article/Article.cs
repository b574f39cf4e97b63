using Melroro.ApiClient.Client;

namespace Melroro.ApiClient.Api.Entities.Article;

/// <summary>
/// Keeps a reference to the shared client and is not exposed through IValbeTraClient.
/// </summary>
internal class Article
{
    private readonly ValbeTraClient _valbeTraClient;

    public Article(ValbeTraClient valbeTraClient)
    {
        _valbeTraClient = valbeTraClient;
    }
}
