/*
 * Holds the two keys Comparer builds for each object: Identity from the identity-mapped values,
 * and Hash from all mapped values.
 */
namespace ZalsaLio.EntityFramework.Comparing
{
    internal class CompareObject
    {
        public CompareObject()
        {
            Identity = string.Empty;
            Hash = string.Empty;
        }

        public string Identity { get; set; }
        public string Hash { get; set; }
    }
}
