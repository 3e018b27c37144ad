using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Threading;

namespace GraphControlTool.GraphControl
{
    /// <summary>
    /// The chart: a double-buffered Windows Forms control, painted with System.Drawing and hosted
    /// in RealtimeGraphControl. Its window spans Duration from startTime; each item's points come
    /// incrementally from its DataSource and its PendingValue, and those drawn in the current
    /// window stay in the item's Items so that the whole chart can be painted again.
    /// </summary>
    public class GraphControl : Control
    {
        /// <summary>
        /// The UI thread, which owns the GraphItems; RedrawChart does its work there.
        /// </summary>
        private readonly Dispatcher dispatcher = Dispatcher.CurrentDispatcher;

        /// <summary>
        /// Paints at most once per RedrawInterval, however often RedrawChart is called.
        /// </summary>
        private readonly DispatcherTimer paintTimer = new DispatcherTimer();

        public ObservableCollection<GraphItem> Items { get; private set; }

        /// <summary>
        /// The time across the chart.
        /// </summary>
        public TimeSpan Duration { get; set; }

        /// <summary>
        /// The time at the chart's left edge.
        /// </summary>
        public TimeSpan startTime { get; private set; }

        /// <summary>
        /// The newest sample's time; past startTime + Duration the chart moves on.
        /// </summary>
        public Func<DateTime> GetCurrentTime { get; set; }

        public System.Windows.Media.SolidColorBrush VerticalGridLineColor { get; set; }
        public System.Windows.Media.SolidColorBrush HorizontalGridLineColor { get; set; }
        public int VerticalGridLineCount { get; set; }
        public int HorizontalGridLineCount { get; set; }
        public bool IsScrollVisible { get; set; }
        public bool IsTimeTextVisible { get; set; }

        /// <summary>
        /// The shortest time between two paints, in milliseconds.
        /// </summary>
        public double RedrawInterval
        {
            get { return paintTimer.Interval.TotalMilliseconds; }
            set { paintTimer.Interval = TimeSpan.FromMilliseconds(value); }
        }

        public GraphControl()
        {
            DoubleBuffered = true;
            ResizeRedraw = true;
            Items = new ObservableCollection<GraphItem>();
            Items.CollectionChanged += Items_CollectionChanged;
            paintTimer.Tick += paintTimer_Tick;
        }

        private void Items_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.OldItems != null)
            {
                foreach (GraphItem item in e.OldItems)
                {
                    item.Parent = null;
                }
            }
            if (e.NewItems != null)
            {
                foreach (GraphItem item in e.NewItems)
                {
                    item.Parent = this;
                }
            }
            RedrawChart();
        }

        public void SetStartTime(DateTime time)
        {
            startTime = TimeSpan.FromTicks(time.Ticks);
        }

        /// <summary>
        /// Drops every item's drawn points and blanks the chart.
        /// </summary>
        public void Clear()
        {
            foreach (var item in Items)
            {
                item.Items.Clear();
            }
            Invalidate();
        }

        /// <summary>
        /// Asks for a redraw: each item's new points are taken and the chart painted on the UI
        /// thread, once RedrawInterval has passed. Callable from any thread.
        /// </summary>
        public void RedrawChart()
        {
            if (!dispatcher.CheckAccess())
            {
                dispatcher.BeginInvoke(new Action(RedrawChart));
                return;
            }
            if (!paintTimer.IsEnabled)
            {
                paintTimer.Start();
            }
        }

        private void paintTimer_Tick(object sender, EventArgs e)
        {
            paintTimer.Stop();
            if (GetCurrentTime != null)
            {
                var current = TimeSpan.FromTicks(GetCurrentTime().Ticks);
                if (current > startTime + Duration)
                {
                    startTime = current;
                    foreach (var item in Items)
                    {
                        item.LastTick = new GraphPoint();
                    }
                }
            }

            foreach (var item in Items)
            {
                AppendPoints(item);
            }
            Invalidate();
        }

        private void AppendPoints(GraphItem item)
        {
            // An empty LastTick starts the line afresh: the source is rewound and the drawn
            // points dropped.
            if (item.LastTick == GraphPoint.Empty)
            {
                item.Items.Clear();
                if (item.DataSource != null)
                {
                    item.DataSource.GetEnumerator().Reset();
                }
            }

            var points = (item.DataSource == null ? Enumerable.Empty<GraphPoint>() : item.DataSource.Cast<GraphPoint>())
                .Concat(item.PendingValue.ToArray());
            item.PendingValue.Clear();

            foreach (var point in points)
            {
                var status = GetAppendStatus(point);
                if (status == GraphPointAppendStatus.Exit)
                {
                    break;
                }
                // Each pass begins with the last point already drawn, which is not drawn twice.
                if (status == GraphPointAppendStatus.Normal && (item.Items.Count == 0 || point != item.LastTick))
                {
                    item.Items.Add(point);
                    item.LastTick = point;
                }
            }
        }

        private GraphPointAppendStatus GetAppendStatus(GraphPoint point)
        {
            if (point.Time < startTime)
            {
                return GraphPointAppendStatus.Previous;
            }
            if (point.Time > startTime + Duration)
            {
                return GraphPointAppendStatus.Exit;
            }
            return GraphPointAppendStatus.Normal;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            var g = e.Graphics;
            float width = ClientSize.Width;
            float height = ClientSize.Height;

            using (var pen = new Pen(ToDrawingColor(VerticalGridLineColor)))
            {
                for (int i = 0; i < VerticalGridLineCount; i++)
                {
                    var x = width * i / VerticalGridLineCount;
                    g.DrawLine(pen, x, 0, x, height);
                }
            }
            using (var pen = new Pen(ToDrawingColor(HorizontalGridLineColor)))
            {
                for (int i = 0; i < HorizontalGridLineCount; i++)
                {
                    var y = height * i / HorizontalGridLineCount;
                    g.DrawLine(pen, 0, y, width, y);
                }
            }

            foreach (var item in Items)
            {
                var range = item.Maximum - item.Minimum;
                if (!item.IsLineVisible || item.Items.Count < 2 || range <= 0 || Duration <= TimeSpan.Zero)
                {
                    continue;
                }
                var points = item.Items.Select(p => new PointF(
                    (float)(width * (p.Time - startTime).Ticks / Duration.Ticks),
                    (float)(height * (item.Maximum - p.Value) / range))).ToArray();
                using (var pen = new Pen(item.ClassicBrush, (float)item.LineThickness))
                {
                    g.DrawLines(pen, points);
                }
            }
        }

        private static Color ToDrawingColor(System.Windows.Media.SolidColorBrush brush)
        {
            if (brush == null)
            {
                return Color.LightGray;
            }
            return Color.FromArgb(brush.Color.A, brush.Color.R, brush.Color.G, brush.Color.B);
        }
    }
}
