/*
 * Turns XML elements back into objects of type T with XmlSerializer, either a single element or a
 * sequence into a list.
 */
using System.Collections.Generic;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace ZalsaLio.Core.Types.Extensions.XElement.Deserialize
{
	public static class XElementDeserialize
	{
		public static T Deserialize<T>(this System.Xml.Linq.XElement element)
		{
			var serializer = new XmlSerializer(typeof(T));

			using (var reader = element.CreateReader())
			{
				return (T)serializer.Deserialize(reader);
			}
		}

		public static IEnumerable<T> Deserialize<T>(this IEnumerable<System.Xml.Linq.XElement> elements)
		{
			var result = new List<T>();
			// One serializer is built and reused for every element, and each reader is disposed
			// after its element is read.
			var serializer = new XmlSerializer(typeof(T));

			// The sequence is read eagerly, so an element that fails to deserialize throws before
			// any result is returned.
			foreach (var element in elements)
			{
				using (XmlReader reader = element.CreateReader())
				{
					result.Add((T)serializer.Deserialize(reader));
				}
			}

			return result;
		}
	}
}
