/*
 * A request that supplies the ready-made body for an authentication POST.
 */
namespace Melroro.Tools.RestApi.Interfaces
{
    public interface IAuthenticateRequest : IRequest
    {
        string AuthentcationData { get; }
    }
}
