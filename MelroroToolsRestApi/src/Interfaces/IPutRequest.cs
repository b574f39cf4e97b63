/*
 * A request that supplies the serialized body sent with PUT.
 */
namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IPutRequest : IRequest
    {
        string PutData { get; }
    }
}
