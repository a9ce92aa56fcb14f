// Stands in for the MetroChart WPF chart library (De.TorstenMandelkow.MetroChart): the chart
// controls, series and palette collection that SPInsight's dashboard XAML and view model use.
// Each chart draws its series itself: columns, bars or pie slices from the items' value member.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace De.TorstenMandelkow.MetroChart
{
    /// <summary>A named palette: resource dictionaries holding the brushes of a chart.</summary>
    public partial class ResourceDictionaryCollection : ObservableCollection<ResourceDictionary>
    {
    }

    /// <summary>One series of a chart: the items, and the members giving each item's caption and value.</summary>
    public partial class ChartSeries : FrameworkElement
    {
        public static readonly DependencyProperty SeriesTitleProperty =
            DependencyProperty.Register("SeriesTitle", typeof(string), typeof(ChartSeries), new PropertyMetadata(null, OnSeriesChanged));
        public static readonly DependencyProperty DisplayMemberProperty =
            DependencyProperty.Register("DisplayMember", typeof(string), typeof(ChartSeries), new PropertyMetadata(null, OnSeriesChanged));
        public static readonly DependencyProperty ValueMemberProperty =
            DependencyProperty.Register("ValueMember", typeof(string), typeof(ChartSeries), new PropertyMetadata(null, OnSeriesChanged));
        public static readonly DependencyProperty ItemsSourceProperty =
            DependencyProperty.Register("ItemsSource", typeof(IEnumerable), typeof(ChartSeries), new PropertyMetadata(null, OnItemsSourceChanged));

        internal event EventHandler Changed;

        public string SeriesTitle { get { return (string)GetValue(SeriesTitleProperty); } set { SetValue(SeriesTitleProperty, value); } }
        public string DisplayMember { get { return (string)GetValue(DisplayMemberProperty); } set { SetValue(DisplayMemberProperty, value); } }
        public string ValueMember { get { return (string)GetValue(ValueMemberProperty); } set { SetValue(ValueMemberProperty, value); } }
        public IEnumerable ItemsSource { get { return (IEnumerable)GetValue(ItemsSourceProperty); } set { SetValue(ItemsSourceProperty, value); } }

        /// <summary>The (caption, value) pairs read from the items through DisplayMember and ValueMember.</summary>
        public IList<KeyValuePair<string, double>> GetPoints()
        {
            var points = new List<KeyValuePair<string, double>>();
            if (ItemsSource == null)
                return points;
            foreach (object item in ItemsSource)
            {
                if (item == null)
                    continue;
                string caption = Convert.ToString(ReadMember(item, DisplayMember), CultureInfo.CurrentCulture);
                object raw = ReadMember(item, ValueMember);
                double value;
                try { value = raw == null ? 0 : Convert.ToDouble(raw, CultureInfo.CurrentCulture); }
                catch (FormatException) { value = 0; }
                catch (InvalidCastException) { value = 0; }
                points.Add(new KeyValuePair<string, double>(caption, value));
            }
            return points;
        }

        private static object ReadMember(object item, string member)
        {
            if (string.IsNullOrEmpty(member))
                return item;
            PropertyDescriptor property = TypeDescriptor.GetProperties(item)[member];
            return property == null ? null : property.GetValue(item);
        }

        private static void OnSeriesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((ChartSeries)d).Changed?.Invoke(d, EventArgs.Empty);
        }

        private static void OnItemsSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var series = (ChartSeries)d;
            if (e.OldValue is INotifyCollectionChanged oldItems)
                oldItems.CollectionChanged -= series.OnItemsChanged;
            if (e.NewValue is INotifyCollectionChanged newItems)
                newItems.CollectionChanged += series.OnItemsChanged;
            series.Changed?.Invoke(series, EventArgs.Empty);
        }

        private void OnItemsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            Changed?.Invoke(this, EventArgs.Empty);
        }
    }

    /// <summary>Base of the charts: a title, a subtitle and the series, drawn by the derived chart.</summary>
    public abstract partial class ChartBase : Control
    {
        public static readonly DependencyProperty ChartTitleProperty =
            DependencyProperty.Register("ChartTitle", typeof(string), typeof(ChartBase), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));
        public static readonly DependencyProperty ChartSubTitleProperty =
            DependencyProperty.Register("ChartSubTitle", typeof(string), typeof(ChartBase), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender));

        private static readonly Brush[] Palette =
        {
            Brushes.SteelBlue, Brushes.DarkOrange, Brushes.SeaGreen, Brushes.IndianRed,
            Brushes.MediumPurple, Brushes.Goldenrod, Brushes.Teal, Brushes.SlateGray
        };

        private readonly ObservableCollection<ChartSeries> series = new ObservableCollection<ChartSeries>();

        protected ChartBase()
        {
            series.CollectionChanged += OnSeriesCollectionChanged;
            DataContextChanged += (s, e) => { foreach (ChartSeries item in series) item.DataContext = e.NewValue; };
        }

        public string ChartTitle { get { return (string)GetValue(ChartTitleProperty); } set { SetValue(ChartTitleProperty, value); } }
        public string ChartSubTitle { get { return (string)GetValue(ChartSubTitleProperty); } set { SetValue(ChartSubTitleProperty, value); } }
        public ObservableCollection<ChartSeries> Series { get { return series; } }

        private void OnSeriesCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
                foreach (ChartSeries item in e.NewItems)
                {
                    // The series are no visual children: they take the chart's data context so
                    // that their ItemsSource bindings resolve.
                    item.DataContext = DataContext;
                    item.Changed += (s, a) => InvalidateVisual();
                }
            InvalidateVisual();
        }

        protected static Brush BrushAt(int index)
        {
            return Palette[index % Palette.Length];
        }

        protected FormattedText Text(string text, double size)
        {
            return new FormattedText(text ?? string.Empty, CultureInfo.CurrentCulture, FlowDirection.LeftToRight,
                new Typeface("Segoe UI"), size, Brushes.Black, 1.0);
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);
            double top = 0;
            if (!string.IsNullOrEmpty(ChartTitle))
            {
                var title = Text(ChartTitle, 14);
                drawingContext.DrawText(title, new Point(4, top));
                top += title.Height;
            }
            if (!string.IsNullOrEmpty(ChartSubTitle))
            {
                var subTitle = Text(ChartSubTitle, 11);
                drawingContext.DrawText(subTitle, new Point(4, top));
                top += subTitle.Height;
            }
            var plot = new Rect(4, top + 4, Math.Max(0, ActualWidth - 8), Math.Max(0, ActualHeight - top - 8));
            var points = series.SelectMany(s => s.GetPoints()).ToList();
            if (points.Count > 0 && plot.Width > 0 && plot.Height > 0)
                RenderPoints(drawingContext, plot, points);
        }

        /// <summary>Draws the series' points inside the plot area.</summary>
        protected abstract void RenderPoints(DrawingContext drawingContext, Rect plot, IList<KeyValuePair<string, double>> points);
    }

    /// <summary>Vertical columns, one per point, scaled to the largest value.</summary>
    public partial class ClusteredColumnChart : ChartBase
    {
        protected override void RenderPoints(DrawingContext drawingContext, Rect plot, IList<KeyValuePair<string, double>> points)
        {
            double max = Math.Max(points.Max(p => p.Value), 1e-9);
            double width = plot.Width / points.Count;
            for (int i = 0; i < points.Count; i++)
            {
                double height = Math.Max(0, points[i].Value) / max * (plot.Height - 14);
                drawingContext.DrawRectangle(BrushAt(0), null, new Rect(plot.X + i * width + 1, plot.Bottom - 14 - height, Math.Max(0, width - 2), height));
                drawingContext.DrawText(Text(points[i].Key, 9), new Point(plot.X + i * width + 1, plot.Bottom - 12));
            }
        }
    }

    /// <summary>Horizontal bars, one per point, scaled to the largest value.</summary>
    public partial class ClusteredBarChart : ChartBase
    {
        protected override void RenderPoints(DrawingContext drawingContext, Rect plot, IList<KeyValuePair<string, double>> points)
        {
            double max = Math.Max(points.Max(p => p.Value), 1e-9);
            double height = plot.Height / points.Count;
            double labelWidth = Math.Min(plot.Width / 3, 120);
            for (int i = 0; i < points.Count; i++)
            {
                double width = Math.Max(0, points[i].Value) / max * (plot.Width - labelWidth);
                drawingContext.DrawText(Text(points[i].Key, 10), new Point(plot.X, plot.Y + i * height));
                drawingContext.DrawRectangle(BrushAt(0), null, new Rect(plot.X + labelWidth, plot.Y + i * height + 1, width, Math.Max(0, height - 2)));
            }
        }
    }

    /// <summary>A pie with one slice per point, each slice's angle in proportion to its value.</summary>
    public partial class PieChart : ChartBase
    {
        protected override void RenderPoints(DrawingContext drawingContext, Rect plot, IList<KeyValuePair<string, double>> points)
        {
            double total = points.Sum(p => Math.Max(0, p.Value));
            if (total <= 0)
                return;
            double radius = Math.Min(plot.Width, plot.Height) / 2;
            var center = new Point(plot.X + radius, plot.Y + radius);
            double angle = 0;
            for (int i = 0; i < points.Count; i++)
            {
                double sweep = Math.Max(0, points[i].Value) / total * 360;
                if (sweep <= 0)
                    continue;
                drawingContext.DrawGeometry(BrushAt(i), new Pen(Brushes.White, 1), Slice(center, radius, angle, sweep));
                drawingContext.DrawRectangle(BrushAt(i), null, new Rect(plot.X + 2 * radius + 8, plot.Y + i * 14 + 2, 10, 10));
                drawingContext.DrawText(Text(points[i].Key, 10), new Point(plot.X + 2 * radius + 22, plot.Y + i * 14));
                angle += sweep;
            }
        }

        private static Geometry Slice(Point center, double radius, double startAngle, double sweep)
        {
            if (sweep >= 360)
                return new EllipseGeometry(center, radius, radius);
            Func<double, Point> at = a => new Point(center.X + radius * Math.Cos(a * Math.PI / 180), center.Y + radius * Math.Sin(a * Math.PI / 180));
            var figure = new PathFigure { StartPoint = center, IsClosed = true };
            figure.Segments.Add(new LineSegment(at(startAngle), true));
            figure.Segments.Add(new ArcSegment(at(startAngle + sweep), new Size(radius, radius), 0, sweep > 180, SweepDirection.Clockwise, true));
            var geometry = new PathGeometry();
            geometry.Figures.Add(figure);
            return geometry;
        }
    }
}
