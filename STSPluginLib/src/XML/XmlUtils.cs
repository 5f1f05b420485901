/*
 * Converts objects to and from XML text with XmlSerializer. ToXML writes through
 * XmlFragmentWriter, which leaves out the XML declaration and the xsd and xsi namespace
 * attributes. FromXML returns default, which is null for classes, when deserialization throws.
 */
using System;
using System.IO;
using System.Xml.Serialization;

namespace STSPluginLib.XML
{
    public static class XMLUtils
    {
        public static T FromXML<T>(this string xml)
        {
            var serializer = new XmlSerializer(typeof(T));
            using var reader = new StringReader(xml);
            try
            {
                return (T)serializer.Deserialize(reader);
            }
            catch (Exception)
            {
                return default;
            }
        }

        public static string ToXML<T>(this T obj)
        {
            var serializer = new XmlSerializer(typeof(T));
            using var writer = new StringWriter();
            using var output = new XmlFragmentWriter(writer);
            serializer.Serialize(output, obj);
            return writer.ToString();
        }
    }
}
