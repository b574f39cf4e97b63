/*
 * Abstraction for one pass that reconciles OAuth identities against the admin API.
 */
using System.Threading.Tasks;

namespace ZalsaLio.BackgroundWorkers.Oauth;

public interface IOauthSyncService
{
    Task Sync();
}
