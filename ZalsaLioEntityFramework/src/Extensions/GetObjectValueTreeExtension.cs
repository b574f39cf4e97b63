/*
 * Collects a node number and all its descendants from the object_value rows of one named property.
 */
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;

namespace ZalsaLio.EntityFramework.Extensions {
    public static class GetObjectValueTreeExtension {
        public static int?[] GetObjectValueTree(this Entities context, string propertyName, int? topNo) {
            // All rows for the property are loaded into memory once, and the walk below runs over
            // that list.
            var valueTree = context.object_value.Join(context.object_property,
                    object_value => object_value.int_property,
                    object_property => object_property.id,
                    (object_value, object_property) => new { object_value, object_property })
                .Where(joined => joined.object_property.str_name == propertyName).Select(joined => joined.object_value).ToList();

            var returnValue = new List<int?>();
            var idStack = new Stack<int?>();
            // The starting number is always the first element, even when it is null. A null start
            // collects the rows whose parent is null.
            idStack.Push(topNo);

            while(idStack.Count > 0) {
                var currentNo = idStack.Pop();
                returnValue.Add(currentNo);

                // Traversal is depth-first and last-pushed-first. For example, start 1 with
                // children 2 and 3 yields 1, 3, then 3's descendants, then 2.
                var childNos = valueTree.Where(x => x.int_parent == currentNo && x.int_no != null);
                foreach(var item in childNos) {
                    idStack.Push(item.int_no);
                }
            }

            return returnValue.ToArray();
        }
    }
}
