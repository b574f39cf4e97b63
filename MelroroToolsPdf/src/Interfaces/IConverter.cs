/*
 * Contract turning a named file's bytes into converted bytes.
 */
namespace Melroro.Tools.Pdf.Interfaces
{
    public interface IConverter
    {
        byte[] Convert(byte[] data, string filename);
    }
}
