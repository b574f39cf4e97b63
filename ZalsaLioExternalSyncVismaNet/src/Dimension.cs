/*
 * Shape of a dimension response, whose segments hold per-segment definitions such as length.
 */
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

public class Dimension
{
    public string id { get; set; }
    public int length { get; set; }
    public string description { get; set; }
    public SpecificSubAccount[] segments { get; set; }
}
