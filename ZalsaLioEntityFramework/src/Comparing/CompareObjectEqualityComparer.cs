/*
 * Treats two CompareObjects as equal when their Hash strings match, ignoring Identity. Comparer
 * uses this to find models whose full mapped-value key has no exact database match.
 */
using System.Collections.Generic;

namespace ZalsaLio.EntityFramework.Comparing
{
    internal class CompareObjectEqualityComparer : IEqualityComparer<CompareObject>
    {
        public bool Equals(CompareObject x, CompareObject y)
        {
            return x.Hash == y.Hash;
        }

        public int GetHashCode(CompareObject obj)
        {
            if (obj == null)
            {
                return 0;
            }

            return obj.Hash.GetHashCode() * 397 ^ obj.Hash.GetHashCode();
        }
    }
}
