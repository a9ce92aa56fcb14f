using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Whole-number box with up and down buttons, used for the schedule intervals (days, weeks,
    /// day of month) and the SQL truncation days. Its content is a Grid whose first child is the
    /// TextBox holding the number, which the report options read directly.
    /// </summary>
    public partial class Numericupdown : UserControl
    {
        private readonly TextBox numberBox = new TextBox() { Text = "1", VerticalContentAlignment = VerticalAlignment.Center };

        public int Minimum { get; set; } = 1;
        public int Maximum { get; set; } = 999;

        public Numericupdown()
        {
            Grid grid = new Grid();
            grid.ColumnDefinitions.Add(new ColumnDefinition());
            grid.ColumnDefinitions.Add(new ColumnDefinition() { Width = GridLength.Auto });
            grid.Children.Add(numberBox);
            StackPanel buttons = new StackPanel();
            Grid.SetColumn(buttons, 1);
            Button up = new Button() { Content = "\u25B2", FontSize = 6, Padding = new Thickness(2, 0, 2, 0) };
            Button down = new Button() { Content = "\u25BC", FontSize = 6, Padding = new Thickness(2, 0, 2, 0) };
            up.Click += (sender, e) => NumValue = NumValue + 1;
            down.Click += (sender, e) => NumValue = NumValue - 1;
            buttons.Children.Add(up);
            buttons.Children.Add(down);
            grid.Children.Add(buttons);
            numberBox.PreviewTextInput += (sender, e) => e.Handled = !char.IsDigit(e.Text, 0);
            numberBox.LostFocus += (sender, e) => NumValue = NumValue;
            DataObject.AddPastingHandler(numberBox, (sender, e) => e.CancelCommand());
            Content = grid;
        }

        /// <summary>
        /// The number shown, kept between Minimum and Maximum; text that is not a number reads as
        /// Minimum.
        /// </summary>
        public int NumValue
        {
            get
            {
                int value;
                if (!int.TryParse(numberBox.Text, out value))
                    return Minimum;
                return Math.Max(Minimum, Math.Min(Maximum, value));
            }
            set
            {
                numberBox.Text = Math.Max(Minimum, Math.Min(Maximum, value)).ToString();
            }
        }
    }
}
