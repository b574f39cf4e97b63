/*
 * Copies values between objects by reflection. MapToDbObject is driven by MapToAttribute on the
 * model's properties: each attribute names a target property on the database object, and the value
 * may be regex-replaced and truncated before ToSafeValue adapts it to the target type.
 * SimpleMapping is driven by the destination's properties. It copies same-named source values and
 * rebuilds lists and nested objects as new instances, with IsSimpleType deciding which values are
 * assigned directly.
 */
using ZalsaLio.Core.Types.Extensions.Object;
using ZalsaLio.Core.Types.Extensions.Object.ToSafeValue;
using ZalsaLio.Core.Types.Extensions.String;
using System;
using System.Collections;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.EntityFramework.Mapping
{
    public class Mapping
    {
        public static T MapToDbObject<T>(T dbObject, object model)
        {
            foreach (var property in model.GetType().GetProperties())
            {
                // Only attributes declared on the property itself count, and when several are
                // present only the first is used.
                var mapToAttribute = Attribute.GetCustomAttributes(property, typeof(MapToAttribute), false).Cast<MapToAttribute>().FirstOrDefault();
                if (mapToAttribute != null)
                {
                    // Target names match case-sensitively, and a name with no such property skips
                    // the value silently.
                    var dbProp = dbObject.GetType().GetProperty(mapToAttribute.Property);
                    if (dbProp != null)
                    {
                        var value = property.GetValue(model);

                        if (!string.IsNullOrEmpty(mapToAttribute.RegexPattern))
                        {
                            // Runs before truncation, so the length limit applies to the replaced
                            // text. As below, a null becomes an empty string.
                            value = Regex.Replace(System.Convert.ToString(value), mapToAttribute.RegexPattern, mapToAttribute.RegexReplaceWith);
                        }

                        // A MaxLength of zero or less means no limit. When set, the value becomes
                        // a string even if it is short: with MaxLength 5, "abcdefgh" becomes
                        // "abcde".
                        if (mapToAttribute.MaxLength > 0)
                        {
                            var str = System.Convert.ToString(value);
                            if (str.Length > mapToAttribute.MaxLength)
                            {
                                str = str.Substring(0, mapToAttribute.MaxLength);
                            }
                            value = str;
                        }

                        dbProp.SetValue(dbObject, value.ToSafeValue(dbProp.PropertyType));
                    }
                }
            }
            return dbObject;
        }

        public static D SimpleMapping<S, D>(S source, D destination)
        {
            // Properties missing on the source are skipped and keep the destination's existing
            // value. Any failure is rethrown naming the property and carrying only the original
            // message.
            foreach (var prop in destination.GetType().GetProperties())
            {
                try
                {
                    var sprop = source.GetType().GetProperty(prop.Name);
                    if (sprop == null)
                    {
                        continue;
                    }

                    // Simple types are checked first because string is also IEnumerable and would
                    // otherwise take the list branch.
                    if (IsSimpleType(prop.PropertyType))
                    {
                        prop.SetValue(destination, sprop.GetValue(source));
                    }
                    else if (typeof(System.Collections.IEnumerable).IsAssignableFrom(prop.PropertyType))
                    {
                        // The destination type needs a parameterless constructor, must implement
                        // IList and supplies its first generic argument as the element type, as
                        // List<T> does. A null source list still leaves a new empty list on the
                        // destination.
                        var listToSet = (IList)Activator.CreateInstance(prop.PropertyType);
                        var listToMap = (IList)sprop.GetValue(source);

                        if (listToMap != null)
                        {
                            if (IsSimpleType(listToSet.GetType().GetGenericArguments()[0]))
                            {
                                foreach (var item in listToMap)
                                {
                                    listToSet.Add(item);
                                }
                            }
                            else
                            {
                                foreach (var item in listToMap)
                                {
                                    var mappedItem = SimpleMapping(item, Activator.CreateInstance(listToSet.GetType().GetGenericArguments()[0]));
                                    listToSet.Add(mappedItem);
                                }
                            }
                        }

                        prop.SetValue(destination, listToSet);
                    }
                    else
                    {
                        var sourceValue = sprop.GetValue(source);
                        // Null stays null. Otherwise a fresh instance of the destination type is
                        // filled recursively, so the source object itself is not assigned.
                        object destValue = sourceValue == null ? null : SimpleMapping(sourceValue, Activator.CreateInstance(prop.PropertyType));
                        prop.SetValue(destination, destValue);
                    }
                }
                catch (Exception ex)
                {
                    throw new Exception($@"Property: {prop.Name}, Error: {ex.Message}");
                }
            }
            return destination;
        }

        /// <summary>
        /// Concrete enums pass the TypeCode test, which reports their underlying integer type.
        /// DateTimeOffset, TimeSpan and Guid report Object and so need the explicit list.
        /// Nullable&lt;T&gt; also reports Object, hence the last test on its argument.
        /// </summary>
        private static bool IsSimpleType(Type type)
        {
            return
                type.IsPrimitive ||
                new Type[] {
            typeof(Enum),
            typeof(String),
            typeof(Decimal),
            typeof(DateTime),
            typeof(DateTimeOffset),
            typeof(TimeSpan),
            typeof(Guid)
                }.Contains(type) ||
                Type.GetTypeCode(type) != TypeCode.Object ||
                (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>) && IsSimpleType(type.GetGenericArguments()[0]));
        }
    }
}
