/*
 * Caller contract exposing only the generic GET that returns deserialized data.
 */
namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IRestApiCaller
    {
        TResult GetData<TResult>(IGetRequest request);
    }
}
