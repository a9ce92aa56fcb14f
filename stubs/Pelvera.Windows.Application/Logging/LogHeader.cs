// Stands in for the maker's Pelvera.Windows.Application.Logging.LogHeader (one name/value line of a log file header).
namespace Pelvera.Windows.Application.Logging
{
    public partial class LogHeader
    {
        public LogHeader(string name, string value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; set; }

        public string Value { get; set; }
    }
}
