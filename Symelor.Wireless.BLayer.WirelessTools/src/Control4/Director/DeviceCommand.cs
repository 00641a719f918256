#pragma warning disable 1591
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

namespace Symelor.Wireless.BLayer.WirelessTools.Control4.Director
{
    /// <summary>
    /// Builds a "devicecommand" XML fragment with the shape command, params, param, name, value,
    /// static.
    /// </summary>
    internal static class DeviceCommand
    {
        /// <summary>
        /// Converts a command and parameter collection to an XML command
        /// specific to the Control4 Director event system.
        /// </summary>
        /// <param name="name">Name of the command.</param>
        /// <param name="parameters">Parameters to be passed with the command.</param>
        /// <returns>string of Xml per the Control4 specification.</returns>
        public static string ToXml(string name, ParameterCollection parameters)
        {
            var buffer = new StringBuilder();
            var xmlSettings = new XmlWriterSettings();
            // The result is a fragment, so no XML declaration is written in front of it.
            xmlSettings.OmitXmlDeclaration = true;
            using (var writer = XmlWriter.Create(buffer, xmlSettings))
            {
                writer.WriteStartElement("devicecommand");
                writer.WriteElementString("command", name);
                
                // The "params" element is always written, and it is empty when parameters is null
                // or has no entries.
                writer.WriteStartElement("params");
                if (parameters != null)
                {
                    // Parameters are written in the collection's enumeration order. A
                    // DictionaryBase does not keep insertion order, so that order is not
                    // guaranteed.
                    foreach (DictionaryEntry entry in parameters)
                    {
                        WriteParameter(writer, entry.Key as string, entry.Value);
                    }
                }
                writer.WriteEndElement();

                writer.WriteEndElement();
            }

            return buffer.ToString();
        }

        /// <summary>
        /// Writes one param element whose "type" attribute is taken from the runtime type of the
        /// value. Only exact string, int and bool values are accepted, so a boxed long, short or
        /// enum throws.
        /// </summary>
        private static void WriteParameter(XmlWriter writer, string name, object value)
        {
            writer.WriteStartElement("param");
            writer.WriteElementString("name", name);
            writer.WriteStartElement("value");
            if (value is string)
            {
                writer.WriteAttributeString("type", "STRING");
                // Leading and trailing whitespace is trimmed before the value is written.
                string strVal = value.ToString().Trim();
                // A trimmed value that starts with "<" and ends with ">" is inserted as raw markup
                // and is not escaped. For example "<x>1</x>" becomes a child element of static,
                // while "a<b" is written as escaped text.
                if (strVal.StartsWith("<") && strVal.EndsWith(">"))
                {
                    writer.WriteStartElement("static");
                    writer.WriteRaw(strVal);
                    writer.WriteEndElement();
                }
                else
                {
                    writer.WriteElementString("static", strVal);
                }
            }
            else if (value is int)
            {
                writer.WriteAttributeString("type", "INTEGER");
                writer.WriteElementString("static", value.ToString());
            }
            else if (value is bool)
            {
                writer.WriteAttributeString("type", "BOOL");
                // Booleans are written as "1" or "0", not as "True" or "False".
                writer.WriteElementString("static", ((bool)value) ? "1" : "0");
            }
            else
            {
                throw new ArgumentException("Valid types are 'string', 'int', and 'bool'", "value");
            }
            writer.WriteEndElement();
            writer.WriteEndElement();
        }
    }

    /// <summary>
    /// Name-to-value map for command parameters. Keys are compared case-sensitively.
    /// </summary>
    public class ParameterCollection : DictionaryBase
    {
        /// <summary>
        /// Gets or sets the <see cref="System.Object"/> with the specified parameter name.
        /// </summary>
        /// <value>
        /// The <see cref="System.Object"/>.
        /// </value>
        /// <param name="parameterName">Name of the parameter.</param>
        /// <returns></returns>
        public object this[string parameterName]
        {
            // A missing name gives null here and does not throw.
            get
            {
                return Dictionary[parameterName];
            }
            // Setting a name adds the entry or replaces an existing one.
            set
            {
                Dictionary[parameterName] = value;
            }
        }

        /// <summary>
        /// Gets the parameters.
        /// </summary>
        /// <value>
        /// The parameters.
        /// </value>
        public ICollection Parameters
        {
            get
            {
                return this.Dictionary.Keys;
            }
        }

        /// <summary>
        /// Gets the values.
        /// </summary>
        /// <value>
        /// The values.
        /// </value>
        public ICollection Values
        {
            get
            {
                return this.Dictionary.Values;
            }
        }

        /// <summary>
        /// Adds the specified parameter name.
        /// </summary>
        /// <param name="parameterName">Name of the parameter.</param>
        /// <param name="value">The value.</param>
        public void Add(string parameterName, object value)
        {
            Dictionary.Add(parameterName, value);
        }

        /// <summary>
        /// Determines whether [contains] [the specified parameter name].
        /// </summary>
        /// <param name="parameterName">Name of the parameter.</param>
        /// <returns>
        ///   <c>true</c> if [contains] [the specified parameter name]; otherwise, <c>false</c>.
        /// </returns>
        public bool Contains(string parameterName)
        {
            return Dictionary.Contains(parameterName);
        }

        /// <summary>
        /// Removes the specified parameter name.
        /// </summary>
        /// <param name="parameterName">Name of the parameter.</param>
        public void Remove(string parameterName)
        {
            Dictionary.Remove(parameterName);
        }
    }
}
