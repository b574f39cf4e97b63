/*
 * A request that supplies the serialized body sent with PATCH.
 */
namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IPatchRequest : IRequest
    {
        string PatchData { get; }
    }
}
