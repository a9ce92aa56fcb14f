// Stands in for the framework's System.Windows.Forms.DataVisualization.Charting (the WinForms Chart
// control), which Mono ships unimplemented: a chart control that draws its series in its chart area
// with the axis titles, grid lines and interval set on it. Only the members the programs call.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace System.Windows.Forms.DataVisualization.Charting
{
    public enum SeriesChartType
    {
        Spline = 4,
        SplineArea = 14
    }

    /// <summary>Elements found in their collection by name.</summary>
    public abstract partial class ChartNamedElement
    {
        public string Name { get; set; }
    }

    public partial class ChartNamedElementCollection<T> : Collection<T> where T : ChartNamedElement
    {
        internal Chart Owner;

        public T this[string name]
        {
            get
            {
                foreach (T item in this)
                {
                    if (item.Name == name)
                    {
                        return item;
                    }
                }
                throw new ArgumentException("No element named '" + name + "'.");
            }
        }

        protected override void InsertItem(int index, T item)
        {
            base.InsertItem(index, item);
            Changed();
        }

        protected override void RemoveItem(int index)
        {
            base.RemoveItem(index);
            Changed();
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            Changed();
        }

        private void Changed()
        {
            if (Owner != null)
            {
                Owner.Invalidate();
            }
        }
    }

    public partial class Grid
    {
        public Grid()
        {
            LineColor = Color.Black;
        }

        public Color LineColor { get; set; }
    }

    public partial class Axis
    {
        public Axis()
        {
            MajorGrid = new Grid();
            LineColor = Color.Black;
            IsMarginVisible = true;
        }

        public Grid MajorGrid { get; private set; }

        /// <summary>Distance between grid lines in axis units; 0 draws none between the ends.</summary>
        public double Interval { get; set; }

        public Color LineColor { get; set; }

        public bool IsMarginVisible { get; set; }

        public string Title { get; set; }
    }

    public partial class ChartArea : ChartNamedElement
    {
        public ChartArea()
        {
            AxisX = new Axis();
            AxisY = new Axis();
        }

        public Axis AxisX { get; private set; }

        public Axis AxisY { get; private set; }
    }

    public partial class Legend : ChartNamedElement
    {
        public Legend()
        {
            Enabled = true;
        }

        public bool Enabled { get; set; }
    }

    public partial class DataPoint
    {
        public DataPoint(double xValue, double yValue)
        {
            XValue = xValue;
            YValues = new double[] { yValue };
        }

        public double XValue { get; set; }

        public double[] YValues { get; set; }
    }

    public partial class DataPointCollection : Collection<DataPoint>
    {
        public int AddXY(double xValue, double yValue)
        {
            Add(new DataPoint(xValue, yValue));
            return Count - 1;
        }
    }

    public partial class Series : ChartNamedElement
    {
        public Series()
        {
            Points = new DataPointCollection();
            ChartType = SeriesChartType.Spline;
            Color = Color.Empty;
            IsVisibleInLegend = true;
        }

        public string ChartArea { get; set; }

        public SeriesChartType ChartType { get; set; }

        public string Legend { get; set; }

        public Color Color { get; set; }

        public bool IsVisibleInLegend { get; set; }

        /// <summary>Points are placed by their index instead of their X value.</summary>
        public bool IsXValueIndexed { get; set; }

        public DataPointCollection Points { get; private set; }
    }

    public partial class Chart : Control, ISupportInitialize
    {
        public Chart()
        {
            ChartAreas = new ChartNamedElementCollection<ChartArea> { Owner = this };
            Legends = new ChartNamedElementCollection<Legend> { Owner = this };
            Series = new ChartNamedElementCollection<Series> { Owner = this };
            SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.ResizeRedraw | ControlStyles.SupportsTransparentBackColor, true);
        }

        public ChartNamedElementCollection<ChartArea> ChartAreas { get; private set; }

        public ChartNamedElementCollection<Legend> Legends { get; private set; }

        public ChartNamedElementCollection<Series> Series { get; private set; }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
            Invalidate();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (ChartAreas.Count == 0)
            {
                return;
            }

            ChartArea area = ChartAreas[0];
            Graphics g = e.Graphics;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            Rectangle bounds = new Rectangle(Padding.Left, Padding.Top, Width - Padding.Horizontal, Height - Padding.Vertical);
            int titleHeight = Font.Height + 4;
            Rectangle plot = Rectangle.FromLTRB(bounds.Left + (string.IsNullOrEmpty(area.AxisY.Title) ? 30 : 30 + titleHeight), bounds.Top + 5, bounds.Right - 10, bounds.Bottom - (string.IsNullOrEmpty(area.AxisX.Title) ? 20 : 20 + titleHeight));
            if (plot.Width <= 0 || plot.Height <= 0)
            {
                return;
            }

            // The ranges cover every point of the area's series, from zero.
            double maxX = 1, maxY = 0;
            foreach (Series series in Series)
            {
                for (int i = 0; i < series.Points.Count; i++)
                {
                    maxX = Math.Max(maxX, series.IsXValueIndexed ? i : series.Points[i].XValue);
                    maxY = Math.Max(maxY, series.Points[i].YValues[0]);
                }
            }
            maxX = Math.Max(maxX, area.AxisX.Interval);
            maxY = Math.Max(maxY, area.AxisY.Interval);
            if (maxY <= 0)
            {
                maxY = 1;
            }

            DrawGrid(g, area.AxisX, plot, maxX, true);
            DrawGrid(g, area.AxisY, plot, maxY, false);
            using (Pen xPen = new Pen(area.AxisX.LineColor))
            using (Pen yPen = new Pen(area.AxisY.LineColor))
            {
                g.DrawLine(xPen, plot.Left, plot.Bottom, plot.Right, plot.Bottom);
                g.DrawLine(yPen, plot.Left, plot.Top, plot.Left, plot.Bottom);
            }

            foreach (Series series in Series)
            {
                DrawSeries(g, series, plot, maxX, maxY);
            }

            using (Brush text = new SolidBrush(ForeColor))
            {
                if (!string.IsNullOrEmpty(area.AxisX.Title))
                {
                    SizeF size = g.MeasureString(area.AxisX.Title, Font);
                    g.DrawString(area.AxisX.Title, Font, text, plot.Left + (plot.Width - size.Width) / 2, bounds.Bottom - titleHeight);
                }
                if (!string.IsNullOrEmpty(area.AxisY.Title))
                {
                    SizeF size = g.MeasureString(area.AxisY.Title, Font);
                    GraphicsState state = g.Save();
                    g.TranslateTransform(bounds.Left, plot.Top + (plot.Height + size.Width) / 2);
                    g.RotateTransform(-90);
                    g.DrawString(area.AxisY.Title, Font, text, 0, 0);
                    g.Restore(state);
                }
                g.DrawString(FormatValue(maxY), Font, text, bounds.Left, plot.Top - 2);
                g.DrawString("0", Font, text, bounds.Left, plot.Bottom - Font.Height);
            }
        }

        private static string FormatValue(double value)
        {
            return value.ToString("0.##");
        }

        private static void DrawGrid(Graphics g, Axis axis, Rectangle plot, double max, bool vertical)
        {
            if (axis.Interval <= 0)
            {
                return;
            }

            using (Pen pen = new Pen(axis.MajorGrid.LineColor))
            {
                for (double value = axis.Interval; value <= max; value += axis.Interval)
                {
                    if (vertical)
                    {
                        float x = plot.Left + (float)(value / max * plot.Width);
                        g.DrawLine(pen, x, plot.Top, x, plot.Bottom);
                    }
                    else
                    {
                        float y = plot.Bottom - (float)(value / max * plot.Height);
                        g.DrawLine(pen, plot.Left, y, plot.Right, y);
                    }
                }
            }
        }

        private static void DrawSeries(Graphics g, Series series, Rectangle plot, double maxX, double maxY)
        {
            if (series.Points.Count == 0)
            {
                return;
            }

            List<PointF> points = new List<PointF>();
            for (int i = 0; i < series.Points.Count; i++)
            {
                double x = series.IsXValueIndexed ? i : series.Points[i].XValue;
                double y = series.Points[i].YValues[0];
                points.Add(new PointF(plot.Left + (float)(x / maxX * plot.Width), plot.Bottom - (float)(y / maxY * plot.Height)));
            }

            Color color = series.Color.IsEmpty ? Color.SteelBlue : series.Color;
            if (points.Count == 1)
            {
                using (Brush brush = new SolidBrush(color))
                {
                    g.FillEllipse(brush, points[0].X - 2, points[0].Y - 2, 4, 4);
                }
                return;
            }

            using (GraphicsPath path = new GraphicsPath())
            {
                path.AddCurve(points.ToArray());
                if (series.ChartType == SeriesChartType.SplineArea)
                {
                    path.AddLine(points[points.Count - 1], new PointF(points[points.Count - 1].X, plot.Bottom));
                    path.AddLine(new PointF(points[points.Count - 1].X, plot.Bottom), new PointF(points[0].X, plot.Bottom));
                    path.CloseFigure();
                    using (Brush brush = new SolidBrush(Color.FromArgb(128, color)))
                    {
                        g.FillPath(brush, path);
                    }
                }
                using (Pen pen = new Pen(color, 2))
                {
                    g.DrawCurve(pen, points.ToArray());
                }
            }
        }
    }
}
