/*
 * A folder tree as returned by the API, with two extensions that flatten it depth first. A
 * folder's own files come before those of its subfolders, and subfolders are taken in their listed
 * order.
 */
using System.Collections.Generic;
using System.Linq;

namespace Melroro.ApiClient.Responses
{
    public class FolderResponse
    {
        public int Id { get; set; }
        public string Name { get; set; }
        public string Path { get; set; }
        public string Url { get; set; }
        public bool HasWriteAccess { get; set; }
        public IEnumerable<FileInfoResponse> Files { get; set; }
        public IEnumerable<FolderResponse> SubFolders { get; set; }
    }

    public static class FolderResponseExtensions
    {
        /// <summary>
        /// Null Files or SubFolders are skipped, but a null folder throws. Example: a root with
        /// file a and subfolder s holding b gives [a.Path, b.Path]. Each level builds a new list,
        /// so the results are eager copies.
        /// </summary>
        public static IEnumerable<string> FlattenFilesPath(this FolderResponse folder)
        {
            List<string> allFiles = new List<string>();

            if (folder.Files != null)
            {
                allFiles.AddRange(folder.Files.Select(file => file.Path));
            }

            if (folder.SubFolders != null)
            {
                foreach (var subFolder in folder.SubFolders)
                {
                    allFiles.AddRange(FlattenFilesPath(subFolder));
                }
            }

            return allFiles;
        }
        
        /// <summary>
        /// Same walk as FlattenFilesPath, but keeps the FileInfoResponse objects themselves.
        /// </summary>
        public static IEnumerable<FileInfoResponse> FlattenFiles(this FolderResponse folder)
        {
            List<FileInfoResponse> allFiles = new List<FileInfoResponse>();

            if (folder.Files != null)
            {
                allFiles.AddRange(folder.Files);
            }

            if (folder.SubFolders != null)
            {
                foreach (var subFolder in folder.SubFolders)
                {
                    allFiles.AddRange(FlattenFiles(subFolder));
                }
            }

            return allFiles;
        }
    }
}
