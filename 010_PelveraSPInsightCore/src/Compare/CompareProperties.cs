/*
 * Wraps a string-to-string dictionary exposed through Fields. The public backing field starts as
 * an empty dictionary, and the setter can replace it with another dictionary or with null.
 */
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Compare
{
    public class CompareProperties
    {
        public Dictionary<string, string> Fields
        {
            get { return _CompareProperties; }
            set { _CompareProperties = value; }
        }

        public Dictionary<string, string> _CompareProperties = new Dictionary<string, string>();
    }
}
