/*
 * Factory chosen by file extension that produces converters.
 */
namespace Melroro.Tools.Pdf.Interfaces
{
    public interface IConverterFactory
    {
        bool AppliesTo(string extension);
        IConverter Create();
    }
}
