#pragma warning disable 1591
using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Xml;

namespace Symelor.Wireless.BLayer.WirelessTools.Control4.Director
{
    /// <summary>
    /// Builds a "c4soap" element that holds each parameter as a param element with name and type
    /// attributes.
    /// </summary>
    internal static class C4SoapMessage
    {
        public static string ToXml(string name, ParameterCollection parameters, bool isOneWay)
        {
            var buffer = new StringBuilder();
            var xmlSettings = new XmlWriterSettings();
            xmlSettings.OmitXmlDeclaration = true;
            using (var writer = XmlWriter.Create(buffer, xmlSettings))
            {
                writer.WriteStartElement("c4soap");
                writer.WriteAttributeString("name", name);
                // bool.ToString() writes "True" or "False", with a capital first letter.
                writer.WriteAttributeString("async", isOneWay.ToString());

                // There is no null check here, so a null parameters argument throws.
                // DeviceCommand.ToXml accepts null instead.
                foreach (DictionaryEntry entry in parameters)
                {
                    WriteParameter(writer, entry.Key as string, entry.Value);
                }
                writer.WriteEndElement();
            }

            return buffer.ToString();
        }

        private static void WriteParameter(XmlWriter writer, string name, object value)
        {
            writer.WriteStartElement("param");
            writer.WriteAttributeString("name", name);
            // The value is written directly as the content of param, with no static child element.
            // The type names are lowercase: "string", "number", "bool".
            if (value is string)
            {
                writer.WriteAttributeString("type", "string");
                string strVal = value.ToString().Trim();
                // A trimmed value wrapped in "<" and ">" is inserted as raw, unescaped markup, the
                // same as in DeviceCommand.
                if (strVal.StartsWith("<") && strVal.EndsWith(">"))
                {                    
                    writer.WriteRaw(strVal);
                }
                else
                {
                    writer.WriteString(strVal);
                }
            }
            else if (value is int)
            {
                writer.WriteAttributeString("type", "number");
                writer.WriteString(value.ToString());
            }
            else if (value is bool)
            {
                writer.WriteAttributeString("type", "bool");
                writer.WriteString(((bool)value) ? "1" : "0");
            }
            else
            {
                throw new ArgumentException("Valid types are 'string', 'int', and 'bool'", "value");
            }
            writer.WriteEndElement();
        }
    }
}
