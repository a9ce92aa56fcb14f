using System;
using System.Globalization;
using System.Windows.Controls;
using System.Windows.Input;

namespace Pelvera.SPInsight.Models
{
    /// <summary>
    /// Date and time box (the start time of a schedule). Value is the date and time shown, null
    /// when the box is empty; the text follows Format (Time by default, "HH:mm"), and typed text is
    /// read back when the box loses focus or Enter is pressed.
    /// </summary>
    public partial class DateTimePicker : UserControl
    {
        private readonly TextBox valueBox = new TextBox();
        private DateTime? value;
        private DateTimePickerFormat format = DateTimePickerFormat.Time;

        public DateTimePicker()
        {
            valueBox.LostFocus += (sender, e) => ReadText();
            valueBox.KeyDown += (sender, e) => { if (e.Key == Key.Enter) ReadText(); };
            Content = valueBox;
            Value = DateTime.Now;
        }

        public string CustomFormat { get; set; } = "dd/MM/yyyy HH:mm";

        public DateTimePickerFormat Format
        {
            get { return format; }
            set { format = value; ShowValue(); }
        }

        public DateTime? Value
        {
            get { return value; }
            set { this.value = value; ShowValue(); }
        }

        private string Pattern
        {
            get
            {
                switch (format)
                {
                    case DateTimePickerFormat.Long: return CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern;
                    case DateTimePickerFormat.Short: return CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern;
                    case DateTimePickerFormat.Custom: return CustomFormat;
                    default: return "HH:mm";
                }
            }
        }

        private void ShowValue()
        {
            valueBox.Text = value.HasValue ? value.Value.ToString(Pattern) : string.Empty;
        }

        /// <summary>
        /// Text that does not parse leaves the previous value in place and shows it again.
        /// </summary>
        private void ReadText()
        {
            DateTime parsed;
            if (string.IsNullOrWhiteSpace(valueBox.Text))
                value = null;
            else if (DateTime.TryParseExact(valueBox.Text.Trim(), Pattern, CultureInfo.CurrentCulture, DateTimeStyles.None, out parsed)
                  || DateTime.TryParse(valueBox.Text.Trim(), CultureInfo.CurrentCulture, DateTimeStyles.None, out parsed))
                value = format == DateTimePickerFormat.Time && value.HasValue ? value.Value.Date + parsed.TimeOfDay : parsed;
            ShowValue();
        }
    }
}
