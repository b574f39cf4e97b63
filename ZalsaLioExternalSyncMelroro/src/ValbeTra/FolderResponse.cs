/*
 * Folder tree returned by a repository, plus a helper that flattens it into the file paths the
 * sync uses to detect existing files.
 */
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class FolderResponse
    {
        public string Name { get; set; }
        public string Path { get; set; }
        public string Url { get; set; }
        public bool HasWriteAccess { get; set; }
        public IEnumerable<FileInfoResponse> Files { get; set; }
        public IEnumerable<FolderResponse> SubFolders { get; set; }
        public int Id { get; set; }
    }

    public static class FolderResponseExtensions
    {
        /// <summary>
        /// Works depth-first, so a folder's own files come before those of its subfolders; null
        /// Files or SubFolders count as empty, and duplicate paths are kept.
        /// </summary>
        public static IEnumerable<string> FlattenFilesPath(this FolderResponse folder)
        {
            var paths = new List<string>();

            if (folder.Files != null)
            {
                paths.AddRange(folder.Files.Select(file => file.Path));
            }

            if (folder.SubFolders != null)
            {
                foreach (var subFolder in folder.SubFolders)
                {
                    paths.AddRange(FlattenFilesPath(subFolder));
                }
            }

            return paths;
        }
    }
}
