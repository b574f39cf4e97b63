/*
 * Compares a collection of database objects with a collection of models and sorts them into Added,
 * Removed and Changes. Each object is reduced to two strings built from mapped properties:
 * Identity from the identity-marked properties, and Hash from every mapped property. GetValue
 * first normalises each value, applying number scale, regex replacement and truncation, so that
 * both sides compare as plain strings. The single-argument overload builds the mapping from
 * MapToAttribute on the model's properties and then delegates to the overload that takes an
 * explicit mapping.
 */
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.EntityFramework.Mapping;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;

namespace ZalsaLio.EntityFramework.Comparing
{
    public class Comparer
    {
        public static CompareResult<T, M> CompareList<T, M>(IEnumerable<T> dbObjectList, IEnumerable<M> modelList)
        {
            // An empty model list returns an empty result, so nothing is reported as Removed even
            // when database objects exist.
            if (!modelList.Any())
            {
                return new CompareResult<T, M>();
            }

            M firstModelObj = modelList.FirstOrDefault();
            // The mapping is taken from the runtime type of the first model only.
            var modelProps = firstModelObj.GetType().GetProperties();

            List<PropertyMap> mapping = new List<PropertyMap>();
            foreach (var modelProp in modelProps)
            {
                // Properties without MapToAttribute are ignored, and only the first such attribute
                // on a property is used.
                var mapToAttribs = modelProp.GetCustomAttributes(typeof(MapToAttribute), false).Cast<MapToAttribute>();
                var mapToAttrib = mapToAttribs.FirstOrDefault();
                if (mapToAttrib != null)
                {
                    mapping.Add(new PropertyMap
                    {
                        DbObjectProperty = mapToAttrib.Property,
                        ExternalObjectPropery = modelProp.Name,
                        IsIdentity = mapToAttrib.IsIdentity,
                        RegexPattern = mapToAttrib.RegexPattern,
                        RegexReplaceWith = mapToAttrib.RegexReplaceWith,
                        DecimalScale = mapToAttrib.DecimalScale,
                        MaxLength = mapToAttrib.MaxLength
                    });
                }
            }

            return CompareList(dbObjectList, modelList, mapping);
        }

        /// <summary>
        /// The order of the mapping fixes the order in which values are concatenated into the keys.
        /// The same order is used on both sides, so equal values give equal keys.
        /// </summary>
        public static CompareResult<T, M> CompareList<T, M>(IEnumerable<T> dbObjectList, IEnumerable<M> modelList, IEnumerable<PropertyMap> mapping)
        {
            if (!modelList.Any())
            {
                return new CompareResult<T, M>();
            }

            List<CompareObject> dbHashed = new List<CompareObject>();
            List<CompareObject> modelHashed = new List<CompareObject>();

            // Several objects can share one identity key, so each dictionary maps an identity to
            // every object that has it.
            Dictionary<string, List<T>> dbObjectHashIdents = new Dictionary<string, List<T>>();
            Dictionary<string, List<M>> modelIdents = new Dictionary<string, List<M>>();

            foreach (var dbObj in dbObjectList)
            {
                CompareObject cmpObj = new CompareObject();

                foreach (var map in mapping)
                {
                    var objValueString = GetValue(dbObj, map.DbObjectProperty, map);

                    // Each value is prefixed with its length, so "1"+"23" and "12"+"3" give
                    // different keys.
                    cmpObj.Hash += objValueString.Length + ":" + objValueString;

                    if (map.IsIdentity)
                    {
                        cmpObj.Identity += objValueString.Length + ":" + objValueString;
                    }
                }

                dbHashed.Add(cmpObj);

                // Database objects are grouped even when their identity values are all empty. For
                // example, two null identity values give the key "0:0:".
                if (dbObjectHashIdents.ContainsKey(cmpObj.Identity))
                {
                    dbObjectHashIdents[cmpObj.Identity].Add(dbObj);
                }
                else
                {
                    dbObjectHashIdents.Add(cmpObj.Identity, new List<T>() { dbObj });
                }
            }

            foreach (var modelObj in modelList)
            {
                CompareObject cmpObj = new CompareObject();
                bool hasIdentityValue = false;

                foreach (var map in mapping)
                {
                    var objValueString = GetValue(modelObj, map.ExternalObjectPropery, map);

                    cmpObj.Hash += objValueString.Length + ":" + objValueString;

                    if (map.IsIdentity)
                    {
                        cmpObj.Identity += objValueString.Length + ":" + objValueString;
                        // Records whether at least one identity value is non-empty.
                        hasIdentityValue |= objValueString.Length > 0;
                    }
                }

                // Models with no non-empty identity value are dropped entirely. If the mapping has
                // no identity entries, every model is dropped, and every database object ends up
                // in Removed under the identity "".
                if (hasIdentityValue)
                {
                    modelHashed.Add(cmpObj);

                    if (modelIdents.ContainsKey(cmpObj.Identity))
                    {
                        modelIdents[cmpObj.Identity].Add(modelObj);
                    }
                    else
                    {
                        modelIdents.Add(cmpObj.Identity, new List<M>() { modelObj });
                    }
                }
            }

            CompareResult<T, M> compareResult = new CompareResult<T, M>();

            // Except yields each identity that is present in the models but absent from the
            // database, once per distinct identity. The inner loop then adds every model grouped
            // under that identity.
            var newRowsIdent = modelHashed
                .Select(x => x.Identity)
                .ToList()
                .Except(dbHashed.Select(x => x.Identity).ToList());

            foreach (var newRow in newRowsIdent)
            {
                foreach (var newRowModel in modelIdents[newRow])
                {
                    compareResult.Added.Add(newRowModel);
                }
            }

            // This mirrors the Added step: each database identity with no model goes to Removed,
            // together with all database objects sharing that identity.
            var deletedRowsIdent = dbHashed
                .Select(x => x.Identity)
                .ToList()
                .Except(modelHashed.Select(x => x.Identity).ToList());

            foreach (var delRow in deletedRowsIdent)
            {
                foreach (var delRowModel in dbObjectHashIdents[delRow])
                {
                    compareResult.Removed.Add(delRowModel);
                }
            }

            // Models whose full Hash has no exact database match are kept, and their identities
            // minus the new and deleted ones remain. Those are identities present on both sides
            // with at least one differing mapped value. For example, db {id 1, name "a"} and model
            // {id 1, name "b"} share identity "1:1" but have hashes "1:11:a" and "1:11:b", so they
            // become a change.
            var changedRowsIdent = modelHashed
                .Except(dbHashed, new CompareObjectEqualityComparer())
                .Select(x => x.Identity)
                .ToList()
                .Except(deletedRowsIdent)
                .Except(newRowsIdent);

            foreach (var rowKey in changedRowsIdent)
            {
                var dbRow = dbHashed.FirstOrDefault(x => x.Identity == rowKey);
                var modelRow = modelHashed.FirstOrDefault(x => x.Identity == rowKey);

                // Every database object is paired with every model under the same identity, so 2
                // database objects and 3 models give 6 changes.
                foreach (var dbObj in dbObjectHashIdents[rowKey])
                {
                    foreach (var modelObj in modelIdents[rowKey])
                    {
                        compareResult.Changes.Add(new CompareChange<T, M> { DbObject = dbObj, Model = modelObj });
                    }
                }
            }

            return compareResult;
        }

        /// <summary>
        /// Reads a property by name through reflection and turns it into the string used in the
        /// keys. A property name that does not exist throws an Exception naming the property and
        /// the type.
        /// </summary>
        private static string GetValue(object obj, string propName, PropertyMap map)
        {
            PropertyInfo prop = obj.GetType().GetProperty(propName);

            if (prop == null)
            {
                throw new Exception($"Bad mapping, {propName} does not exists in {obj.GetType().Name}");
            }

            object val = prop.GetValue(obj);

            if (val == null)
            {
                // Null becomes the empty string, so null and "" produce the same key part, "0:".
                return String.Empty;
            }

            // Nullable types are unwrapped, so an int? is converted and compared like an int.
            Type convertType = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType;

            object finalValue = Convert.ChangeType(val, convertType);

            if (convertType == typeof(decimal))
            {
                finalValue = DecimalOperations((decimal)finalValue, map.DecimalScale);
            }

            if (convertType == typeof(double))
            {
                finalValue = DoubleOperations((double)finalValue, map.DecimalScale);
            }

            // The regex runs on the string form after any number formatting, and truncation comes
            // last, cutting the replaced text.
            if (!String.IsNullOrEmpty(map.RegexPattern))
            {
                finalValue = RegexOperations(Convert.ToString(finalValue), map.RegexPattern, map.RegexReplaceWith);
            }

            if (map.MaxLength > 0)
            {
                var strval = Convert.ToString(finalValue);
                // A MaxLength of 0 or less means no truncation. "abcdef" with MaxLength 3 becomes
                // "abc".
                if (strval.Length > map.MaxLength)
                {
                    strval = strval.Substring(0, map.MaxLength);
                }

                finalValue = strval;
            }

            return Convert.ToString(finalValue);
        }

        private static string DecimalOperations(decimal value, int decimalScale)
        {
            // A scale of 0 or more formats with the "N" format in the current culture, which
            // rounds and adds group separators. For example, 1234.5 with scale 2 gives "1,234.50"
            // under en-US, and 1.004 and 1.0 both become "1.00" and compare equal. A scale below 0
            // uses the plain ToString.
            if (decimalScale > -1)
            {
                return value.ToString($"N{decimalScale.ToString()}");
            }
            else
            {
                return value.ToString();
            }
        }

        private static string DoubleOperations(double value, int decimalScale)
        {
            if (decimalScale > -1)
            {
                return value.ToString($"N{decimalScale.ToString()}");
            }
            else
            {
                return value.ToString();
            }
        }

        private static string RegexOperations(string value, string pattern, string replaceWith)
        {
            return Regex.Replace(value, pattern, replaceWith);
        }
    }
}
