/*
 * Reads loading receipts from JSON files in one folder and moves each file to a "processed"
 * subfolder once it has been handed out. Reading is lazy: a file is deserialized only when the
 * caller asks for the next receipt. The file is moved only when the caller asks for the one after
 * it. Sending orders is not available from this source.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Briterix.BriterixApi.Models;

namespace ZalsaLio.ExternalSync.Briterix.BriterixApi
{
    public class BriterixFileSystemApi : IBriterixApi
    {
        private readonly string _path;

        public BriterixFileSystemApi(string path)
        {
            _path = path;
        }

        /// <summary>
        /// Directory.GetFiles lists only top-level files, so files already moved into "processed"
        /// are not read again. The list is taken once, when enumeration starts.
        /// </summary>
        public IEnumerable<LoadingReceipt> GetLoadingReceipts()
        {
            var files = Directory.GetFiles(_path);

            //create processed dir if not exists
            var processedDir = Path.Combine(_path, "processed");
            Directory.CreateDirectory(processedDir);

            foreach (var file in files)
            {
                yield return JsonConvert.DeserializeObject<LoadingReceipt>(File.ReadAllText(file));
                // This runs only when the caller resumes the loop. If the caller stops early, or
                // throws while handling a receipt, that receipt's file stays in place and is read
                // again on the next run.
                File.Move(file, Path.Combine(processedDir, Path.GetFileName(file)));
            }
        }

        public void NewOrder(INewBriterixOrderDto orderDto)
        {
            throw new NotSupportedException();
        }
    }
}
