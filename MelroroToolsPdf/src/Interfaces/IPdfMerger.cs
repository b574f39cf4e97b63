/*
 * Collects named documents, then returns them merged as bytes.
 */
namespace Melroro.Tools.Pdf.Interfaces
{
    public interface IPdfMerger
    {
        void AddDocument(byte[] data, string fileName);
        byte[] MergeDocuments();
    }
}
