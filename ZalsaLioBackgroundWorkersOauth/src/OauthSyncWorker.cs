/*
 * Gives its base worker a ten-minute Interval, and in Execute it blocks until the OAuth sync
 * finishes, so exceptions from Sync are rethrown from Execute.
 */
using System;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.BackgroundWorker;

namespace ZalsaLio.BackgroundWorkers.Oauth;

public class OauthSyncWorker : BaseBackgroundWorker<OauthSyncWorker>
{
    private readonly IOauthSyncService _oauthSyncService;

    public override TimeSpan Interval => TimeSpan.FromMinutes(10);

    public OauthSyncWorker(ILogger<OauthSyncWorker> logger, IOauthSyncService oauthSyncService) : base(logger)
    {
        _oauthSyncService = oauthSyncService;
    }

    protected override void Execute()
    {
        _oauthSyncService.Sync().GetAwaiter().GetResult();
    }
}
