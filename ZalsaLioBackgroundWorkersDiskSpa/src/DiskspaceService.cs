/*
 * Measures the bytes held under the configured file manager folder and saves the total plus a
 * timestamp as meta settings. Sync checks the stored timestamp first, so a measurement runs at
 * most about once per day.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Infrastructure.MetaSetting;

namespace ZalsaLio.BackgroundWorkers.DiskSpace
{
	public interface IDiskspaceService
	{
		void Sync();
	}
	
	public class DiskspaceService : IDiskspaceService
	{
		private readonly IMetaSettingRepository _metaSettingsRepository;
		private readonly ILogger<DiskspaceService> _logger;

		public DiskspaceService(IMetaSettingRepository metaSettingsRepository, ILogger<DiskspaceService> logger)
		{
			_metaSettingsRepository = metaSettingsRepository;
			_logger = logger;
		}
		
		public void Sync()
		{
			if (!ShouldUpdate())
			{
				return;
			}
			
			var folder = _metaSettingsRepository.GetProperty("filemanagerbasepath")?.Value;
	
			// Throws before anything is saved if the folder is missing, so the timestamp stays old
			// and the next run tries again.
			var size = Calculate(folder);
			
			_logger.LogInformation("Diskspace of {path}: {diskspace}", folder, size);

			_metaSettingsRepository.Save(new FilemanagerDiskspace(size));
			_metaSettingsRepository.Save(new FileManagerLastUpdated(DateTime.Now));
			
		}

		private static long Calculate(string? folder)
		{
			// Directory.Exists returns false for null, so an unset path setting also throws.
			if (!Directory.Exists(folder))
			{
				throw new FileManagerPathMissingException(folder);
			}

			var dir = new DirectoryInfo(folder);
			// Recurses into every subfolder and sums each file's length in bytes.
			return dir.GetFiles("*.*", SearchOption.AllDirectories).Sum(file => file.Length);
		}

		/// <summary>
		/// Returns true if the disk space hasn't been updated for one day.
		/// </summary>
		private bool ShouldUpdate()
		{
			var prop = _metaSettingsRepository.GetProperty("filemanager_lastupdated");
			if (prop == null)
			{
				return true;
			}

			// Strict comparison, so exactly 24 hours after Modified still skips the update.
			return TimeSpan.FromDays(1) < DateTime.Now - prop.Modified;
		}
	}

	[Serializable]
	public class FileManagerPathMissingException : Exception
	{
		public FileManagerPathMissingException(string? path) : base("The path "+ path +" does not exists. Check FILE_MANAGER_BASE_PATH settings")
		{
		}
	}
}
