namespace Melroro.Tools.Pdf.AutoMerge
{
    /// <summary>
    /// Limits for one merged file; MergeNamePrefix is followed by the file's number, from 1.
    /// </summary>
    public class AutoMergerConfig
    {
        public long MaxFileSizeBytes { get; set; }
        public int MaxDocuments { get; set; }
        public string MergeNamePrefix { get; set; }
        public int MaxPageSize { get; set; }
    }
}
