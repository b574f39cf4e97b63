/*
 * Process-wide, lazily created registry of file names, each paired with a sync id and a creation
 * time. HasBeenCheckedBefore both tests and records: the first call for a name and sync id returns
 * false and registers the pair, and later calls return true until MarkAsImported removes all
 * entries for that name or Reset drops the entries created before a given time.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Extensions
{
    public sealed class CheckFileHelper
    {
        private static readonly Lazy<CheckFileHelper> lazy = 
            new Lazy<CheckFileHelper>(() => new CheckFileHelper());

        public static CheckFileHelper Instance => lazy.Value;

        private List<InvalidFile> Files { get; set; }

        private CheckFileHelper()
        {
            Files = new List<InvalidFile>();
        }

        public bool HasBeenCheckedBefore(string filename, int syncId = 0)
        {
            if (Files.Any(x => x.Filename.Equals(filename) && x.SyncId == syncId))
            {
                return true;
            }
            
            Files.Add(new InvalidFile(filename, syncId));
            return false;
        }

        public void MarkAsImported(string filename)
        {
            Files.RemoveAll(x => x.Filename.Equals(filename));
        }

        public void Reset(DateTime date)
        {
            // Entries are stamped with local DateTime.Now, so the date passed in should also be
            // local time.
            Files.RemoveAll(x => x.Created < date);
        }
    }

    internal class InvalidFile
    {
        public InvalidFile(string filename, int syncId)
        {
            Filename = filename;
            SyncId = syncId;
            Created = DateTime.Now;
        }

        public string Filename { get; }
        public int SyncId { get; }
        public DateTime Created { get; }
    }
}
