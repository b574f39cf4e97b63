/*
 * Builds a file path not yet present on disk by appending "_1", "_2" and so on to the base name.
 */
using System.IO;

namespace ZalsaLio.Core.Types.Extensions.String.UniqueFilename
{
	public static class StringUniqueFilename
	{
		private static string UniqueFilename(string path, string fileName, string extension)
		{
			if (File.Exists(Path.Combine(path, fileName + extension)))
			{
				int counter = 1; // second file will get "_1" appended, and so forth
				// Counts upward until a free name is found; with report.txt and report_1.txt
				// present, report_2.txt is returned.
				while (File.Exists(Path.Combine(path, fileName + "_" + counter + extension)))
				{
					counter++;
				}
				fileName += "_" + counter;
			}
			return Path.Combine(path, fileName + extension);
		}

		public static string UniqueFilename(this string fileName)
		{
			return UniqueFilename(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName), Path.GetExtension(fileName));
		}
	}
}
