/*
 * A request that supplies the serialized body sent with POST.
 */
namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IPostRequest : IRequest
    {
        string PostData { get; }
    }
}
