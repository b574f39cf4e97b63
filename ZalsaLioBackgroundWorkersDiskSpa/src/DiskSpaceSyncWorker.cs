/*
 * Background job that hands each run to IDiskspaceService.Sync and waits a randomly drawn interval
 * between runs.
 */
using System;
using System.Globalization;
using Microsoft.Extensions.Logging;

using ZalsaLio.Core.SharedKernel.BackgroundWorker;

namespace ZalsaLio.BackgroundWorkers.DiskSpace
{
	public class DiskSpaceSyncWorker : BaseBackgroundWorker<DiskSpaceSyncWorker>
	{
		/// <summary>
		/// Next's upper bound is exclusive, so each draw gives 300 to 3599 seconds, about five
		/// minutes to just under an hour.
		/// </summary>
		public override TimeSpan Interval => TimeSpan.FromSeconds(Random.Next(300,3600));
		private readonly IDiskspaceService _diskSpaceService;

		public DiskSpaceSyncWorker(ILogger<DiskSpaceSyncWorker> logger, IDiskspaceService diskSpaceService) :
			base(logger, null)
		{
			this._diskSpaceService = diskSpaceService;
		}

		protected override void Execute()
		{
			_diskSpaceService.Sync();
		}

		private static readonly Random Random = new Random();
	}
}
