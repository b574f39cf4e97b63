/*
 * Keeps an in-memory, process-wide record of files already seen, per sync id, in a single lazily
 * created instance. HasBeenCheckedBefore both tests a file and records it, MarkAsImported forgets
 * a file, and Reset drops entries older than a given time. Nothing is persisted, so the record
 * starts empty in each process.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    public sealed class InvalidFileChecker
    {
        /// <summary>
        /// Lazy creates the only instance the first time Instance is read.
        /// </summary>
        private static readonly Lazy<InvalidFileChecker>
            lazy =
                new Lazy<InvalidFileChecker> (() => new InvalidFileChecker());

        public static InvalidFileChecker Instance { get { return lazy.Value; } }

        private List<InvalidFile> Files { get; set; }

        private InvalidFileChecker()
        {
            Files = new List<InvalidFile>();
        }

        /// <summary>
        /// The first call for a name and sync id records it and returns false; later calls with the
        /// same pair return true. Names are compared case-sensitively.
        /// </summary>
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
            // Removes the name under every sync id, so the next check of that file returns false
            // again.
            Files.RemoveAll(x => x.Filename.Equals(filename));
        }

        public void Reset(DateTime date)
        {
            // Entries created before the given time are dropped, and a later check records them
            // again.
            Files.RemoveAll(x => x.Created < date);
        }
    }
}
