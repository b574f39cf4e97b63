/*
 * Has no members, so it holds no data from whatever is bound to it.
 */
namespace ZalsaLio.ExternalSync.Ordrestyring.Api;

public class EmptyResponse
{
}
