using System.Text.Json.Serialization;

namespace ZalsaLio.Infrastructure.SupplierInvoice.JSpecModels;
/// <summary>
/// Specification at https://jsapi.apiary.io/previews/public.jspec.org/types/headers
/// </summary>
public class JSpecHeader
{
    /// <summary>
    /// Optional attribute for senders that can include the raw OCR text.
    /// </summary>
    [JsonPropertyName("rawOCR")]
    public string RawOCR { get; set; } = default!;
    /// <summary>
    /// Optional attribute for senders to include the mean confidence level for all data extracted by the OCR.
    /// </summary>
    [JsonPropertyName("ocrMeanConfidence")]
    public decimal OcrMeanConfidence { get; set; } = default!;
    /// <summary>
    /// Like version "2022.9" or "Document/2022.9"
    /// </summary>
    [JsonPropertyName("jspecJson")]
    public string JspecJson { get; set; } = default!;
}
