/*
 * Pairs raw document bytes with a name for page-count queries.
 */
namespace Melroro.Tools.Pdf.AutoMerge
{
    public class MergeDocument
    {
        public byte[] Data { get; set; }
        public string Name { get; set; }
    }
}
