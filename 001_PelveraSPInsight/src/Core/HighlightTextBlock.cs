using System;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// A text block that paints every occurrence of HighlightText (case ignored) with
    /// HighlightBackground; the result grid's cells use it to show the search matches.
    /// </summary>
    public class HighlightTextBlock : TextBlock
    {
        public static readonly DependencyProperty HighlightTextProperty =
            DependencyProperty.Register("HighlightText", typeof(string), typeof(HighlightTextBlock), new PropertyMetadata(null, OnHighlightChanged));

        public static readonly DependencyProperty HighlightBackgroundProperty =
            DependencyProperty.Register("HighlightBackground", typeof(Brush), typeof(HighlightTextBlock), new PropertyMetadata(Brushes.Yellow, OnHighlightChanged));

        static HighlightTextBlock()
        {
            TextProperty.OverrideMetadata(typeof(HighlightTextBlock), new FrameworkPropertyMetadata(string.Empty, OnHighlightChanged));
        }

        public string HighlightText
        {
            get { return (string)GetValue(HighlightTextProperty); }
            set { SetValue(HighlightTextProperty, value); }
        }

        public Brush HighlightBackground
        {
            get { return (Brush)GetValue(HighlightBackgroundProperty); }
            set { SetValue(HighlightBackgroundProperty, value); }
        }

        private static void OnHighlightChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            HighlightTextBlock block = (HighlightTextBlock)d;
            string text = block.Text ?? string.Empty;
            block.Inlines.Clear();
            if (string.IsNullOrEmpty(block.HighlightText))
            {
                block.Inlines.Add(new Run(text));
                return;
            }
            // The capture group keeps the matches in the split, so they can be painted in place.
            Regex regex = new Regex("(" + Regex.Escape(block.HighlightText) + ")", RegexOptions.IgnoreCase);
            foreach (string part in regex.Split(text))
            {
                Run run = new Run(part);
                if (regex.IsMatch(part))
                {
                    run.Background = block.HighlightBackground;
                }
                block.Inlines.Add(run);
            }
        }
    }
}
