/*
 * Writes a collection of objects to a new CSV file with one column per public property of T. The
 * header row takes each name from CsvColumnAttribute.Name, or the property name when none is
 * given. Each data row passes every value through the attribute's OutputFormat and then quotes it.
 * The whole text is built in memory and written in one call.
 */
using Symelor.Serialization.Attributes;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace Symelor.Serialization.Helper
{
  public  class HelperCsv
    {
        public static void ToCsvFile<T>(ICollection<T> list, string fileName) where T : class
        {
            // The file is never overwritten: an existing file raises ArgumentException before any
            // text is built.
            if (File.Exists(fileName))
            {
                throw new ArgumentException($"File {fileName} Exist");
            }

            var sb = new StringBuilder();
            var properties = typeof(T).GetProperties();

            // Each property's format is read once and keyed by PropertyInfo, so the row loop does
            // no attribute reflection; a property without the attribute maps to null.
            var formats = properties.ToDictionary(prop => prop,
                                                    prop => prop.GetCustomAttributes(true)
                                                            .OfType<CsvColumnAttribute>().FirstOrDefault()?.OutputFormat);
            sb.AppendLine(string.Join(",", properties.Select(prop => GetHeader(prop)).ToArray()));
            // Each value is wrapped in quotes with its inner quotes doubled, so He said "hi"
            // becomes "He said ""hi""", and commas inside it stay in one field.
            list.ToList().ForEach(item =>
                sb.AppendLine(string.Join(",", properties.Select(prop => "\"" + GetFormat(prop.GetValue(item), formats[prop]).Replace("\"", "\"\"") + "\"").ToArray())));

            File.WriteAllText(fileName, sb.ToString());
        }

        private static string GetFormat(object obj, string format)
        {
            obj = obj ?? string.Empty;
            var formattable = obj as IFormattable;

            // A format is applied only when one is given and the value is IFormattable; for
            // example, decimal 3.14159 with "F2" gives 3.14 under an en-US culture.
            if(string.IsNullOrEmpty(format) || formattable == null)
            {
                return obj.ToString();
            }

            return formattable.ToString(format, CultureInfo.CurrentCulture);
        }

        private static string GetHeader(System.Reflection.PropertyInfo propertyInfo)
        {
            var columnName = propertyInfo.GetCustomAttributes(true).OfType<CsvColumnAttribute>().FirstOrDefault()?.Name;

            if(!string.IsNullOrEmpty(columnName))
            {
                return columnName;
            }

            return propertyInfo.Name;
        }
    }
}
