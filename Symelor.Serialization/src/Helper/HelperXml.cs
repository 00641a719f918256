/*
 * Turns objects into XML text with XmlSerializer and reads them back. ToXmlString and GetXml write
 * a string, with GetXml indenting it. LoadFromXML reads one and returns the type's default instead
 * of throwing on failure. GetXml and LoadFromXML accept an XmlSerializer and build one for T
 * otherwise.
 */
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace Symelor.Serialization.Helper
{
    public static class HelperXml
    {
        public static string ToXmlString<T>(object obj)
        {
            // A null object yields an empty string rather than an XML document.
            if (obj == null) return string.Empty;

            var xs = new XmlSerializer(typeof(T));
            var xml = "";
            using (StringWriter sw = new StringWriter())
            {
                using (XmlWriter xw = XmlWriter.Create(sw))
                {
                    xs.Serialize(xw, obj);      
                    xml = sw.ToString();
                }
            }
            return xml;
        }
     
        /// <summary>
        /// 从XML字符串加载
        /// </summary>
        public static T LoadFromXML<T>(this string xmlString, XmlSerializer serializer = null)
        {
            T result = default;
            try
            {
                // XmlSerializer cannot instantiate interface or abstract types, so these return
                // default before any parsing.
                if (typeof(T).IsInterface || typeof(T).IsAbstract) return default;
                using (var sr = new StringReader(xmlString))
                {
                    if (serializer == null)
                        serializer = new XmlSerializer(typeof(T));
                    var obj = serializer.Deserialize(sr);
                    // A passed-in serializer built for another type can produce a non-T object,
                    // which leaves result at default.
                    if (obj is T)
                    {
                        result = (T)obj;
                    }
                }
            }
            catch (System.Exception)
            {
                // Malformed XML, a null string or any other exception is swallowed and reported
                // only as default, which is null for reference types.
                result = default;
            }
            return result;
        }
        /// <summary>
        /// 生成XML形式字符串
        /// </summary>
        public static string GetXml<T>(this T obj, XmlSerializerNamespaces ns = null, XmlSerializer serializer = null)
        {
            using (StringWriter writer = new StringWriter())
            {
                XmlWriterSettings xmlWriterSettings = new XmlWriterSettings();
                xmlWriterSettings.Indent = true;//写入xml子节元素前，是否缩进        
                using (XmlWriter xmlWriter = XmlWriter.Create(writer, xmlWriterSettings))
                {
                    if (serializer == null)
                        serializer = new XmlSerializer(typeof(T));
                    serializer.Serialize(xmlWriter, obj, ns);
                }
                // The text is read only after the XmlWriter is disposed, because disposal flushes
                // its buffered output into the StringWriter.
                return writer.ToString();
            }
        }
    }
}
