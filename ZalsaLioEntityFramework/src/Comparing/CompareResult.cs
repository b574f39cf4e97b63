/*
 * Holds the outcome of Comparer.CompareList: models to add, database objects with no model, and
 * matched pairs with differing values. All three lists start empty.
 */
using System.Collections.Generic;

namespace ZalsaLio.EntityFramework.Comparing
{
    public class CompareResult<T, M>
    {
        public CompareResult()
        {
            Added = new List<M>();
            Changes = new List<CompareChange<T, M>>();
            Removed = new List<T>();
        }

        public List<CompareChange<T, M>> Changes { get; set; }
        public List<T> Removed { get; set; }
        public List<M> Added { get; set; }
    }
}
