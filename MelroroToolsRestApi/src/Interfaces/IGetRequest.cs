/*
 * Extends IRequest without adding members, so it only marks the request's type.
 */
namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IGetRequest : IRequest
    {
    }
}
