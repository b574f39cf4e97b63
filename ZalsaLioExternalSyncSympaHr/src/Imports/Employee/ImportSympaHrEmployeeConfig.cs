/*
 * Reads the SympaHR import settings from an ExternalSyncConfig record: the company, the API base
 * URL and credentials from numbered parameters, an exclusion list of employee numbers, and the
 * last synced SympaID. Each property reads the record again on every access, so nothing is cached.
 */
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.Extensions.String.ToLong;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.SympaHr.Imports.Employee
{
	public class ImportSympaHrEmployeeConfig
	{
		private const string ExcludeEmployeeNumberDelimeter = "[,\r\n]";

		private readonly ExternalSyncConfig _syncConfig;

		public int? CompanyId => _syncConfig.Company;

		public string BaseUrl => _syncConfig.Parameter1;

		public string Username => _syncConfig.Parameter2;

		public string Password => _syncConfig.Parameter3;

		public bool Resync => _syncConfig.Status == (int)ExternalSyncStatus.Resync;

		public int? LastSympaIdSynced => GetSyncKey();

		public IEnumerable<long> ExcludeEmployeeNumbers
		{
			get
			{
				if (!string.IsNullOrEmpty(_syncConfig.Parameter7))
				{
					// For example, "12, 34\n56" splits on commas and newlines into 12, 34 and 56.
					// Trim also strips a trailing \r.
					return Regex.Split(_syncConfig.Parameter7, "[,\n]")
						.Select(x => x.Trim().ToLong()).ToList();
				}

				return Enumerable.Empty<long>();
			}
		}

		public ImportSympaHrEmployeeConfig(ExternalSyncConfig syncConfig)
		{
			_syncConfig = syncConfig;
		}

		/// <summary>
		/// Returns null when a resync is flagged or the stored key isn't an int. Callers then use
		/// 0, so every employee is fetched again.
		/// </summary>
		private int? GetSyncKey()
		{
			if (Resync)
			{
				return null;
			}

			return int.TryParse(_syncConfig.SyncKey, out var syncKey) ? (int?)syncKey : null;
		}
	}
}
