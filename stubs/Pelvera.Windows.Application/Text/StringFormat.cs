// Stands in for the maker's Pelvera.Windows.Application.Text.StringFormat (small text formatting helpers).
namespace Pelvera.Windows.Application.Text
{
    public static partial class StringFormat
    {
        /// <summary>The text between double quotes.</summary>
        public static string Quotes(string text)
        {
            return "\"" + text + "\"";
        }
    }
}
