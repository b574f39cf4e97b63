/*
 * Records a file name and sync id, stamped with the local creation time that
 * InvalidFileChecker.Reset compares against.
 */
using System;


namespace ZalsaLio.ExternalSync.Edi.Shared.EdiNote
{
    class InvalidFile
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
