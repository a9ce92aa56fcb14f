// Stands in for Pelvera.Windows.Application.Text.WordUtils (the maker's text library): what the core library's exporter calls.
namespace Pelvera.Windows.Application.Text
{
    using System.Text.RegularExpressions;

    public static partial class WordUtils
    {
        /// <summary>"SiteCollectionUrl" gives "Site Collection Url"; runs of capitals stay together.</summary>
        public static string SplitCamelCase(string text)
        {
            if (string.IsNullOrEmpty(text))
            {
                return text;
            }
            return Regex.Replace(text, "(?<=[a-z0-9])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ").Trim();
        }
    }
}
