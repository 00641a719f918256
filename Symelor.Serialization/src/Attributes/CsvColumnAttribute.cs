/*
 * Marks a property or field with an optional CSV column header and an optional format string, both
 * read by HelperCsv when it writes a file.
 */
using System;

namespace Symelor.Serialization.Attributes
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, AllowMultiple = false)]
    public class CsvColumnAttribute : Attribute
    {
        public string Name { get; private set; }
        public string OutputFormat { get; private set; }

        public CsvColumnAttribute(string name = null, string outputFormat = null)
        {
            this.Name = name;
            this.OutputFormat = outputFormat;
        }
    }
}
