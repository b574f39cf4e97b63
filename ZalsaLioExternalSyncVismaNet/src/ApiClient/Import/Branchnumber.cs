/*
 * Identifies a branch by its number text and its display name.
 */
namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Branchnumber
    {
        public string number { get; set; }
        public string name { get; set; }
    }
}
