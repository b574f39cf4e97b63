/*
 * Marks an imported record that exposes a Metadata object.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public interface IHasMetadata
    {
        Metadata Metadata { get; }
    }
}
