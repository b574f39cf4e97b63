/*
 * Serializes a value into a new XDocument with an XmlSerializer built for its static type T,
 * optionally using caller-given namespace prefixes.
 */
using System.Xml.Linq;
using System.Xml.Serialization;

namespace ZalsaLio.Core.Types.Extensions.Object.ToXml
{
	public static class ObjectToXml
	{
		public static XDocument ToXml<T>(this T value, XmlSerializerNamespaces namespaces = null)
		{
			var serializer = new XmlSerializer(typeof(T));
			var result = new XDocument();

			// Disposing the writer flushes the serialized output into the document before it is
			// returned.
			using (var writer = result.CreateWriter())
			{
				if (namespaces != null)
					serializer.Serialize(writer, value, namespaces);
				else
					serializer.Serialize(writer, value);
			}

			return result;
		}
	}
}
