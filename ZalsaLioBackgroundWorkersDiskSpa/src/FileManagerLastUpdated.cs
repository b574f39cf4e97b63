/*
 * Meta setting record for the last sync time, stored as text to the second under the key that
 * ShouldUpdate reads.
 */
using System;
using ZalsaLio.Core.Infrastructure.MetaSetting;

namespace ZalsaLio.BackgroundWorkers.DiskSpace
{
	public class FileManagerLastUpdated : IMetaSettingDto
	{
		public FileManagerLastUpdated(DateTime date)
		{
			Value = date.ToString("yyyy-MM-dd HH:mm:ss");
		}

		public string Property => "filemanager_lastupdated";
		public string Value { get; }
		public string Description => "Datum då hårddiskutrymmet senast uppdaterades";
		public int FieldType => 0;
	}
}
