/*
 * Meta setting record that holds the measured total size in bytes as text, formatted with the
 * current culture, under the filemanager_diskspace key.
 */
using System.Globalization;
using ZalsaLio.Core.Infrastructure.MetaSetting;

namespace ZalsaLio.BackgroundWorkers.DiskSpace
{
	public class FilemanagerDiskspace : IMetaSettingDto
	{
		public FilemanagerDiskspace(long diskSpace)
		{
			Value = diskSpace.ToString(CultureInfo.CurrentCulture);
		}

		public string Property => "filemanager_diskspace";
		public string Value { get; }
		public string Description => "Hårddiskutrymme som används av filhanteraren";
		public int FieldType => 0;
	}
}
