/*
 * Holds one data series of a WPF graph. Styling, value range, tooltip, name and data-source
 * settings are dependency properties. Changes to line color, thickness or visibility ask the
 * owning GraphControl, reached through Parent, to redraw. Streaming samples arrive through
 * CurrentTick, and its change callback queues a clone of each new point in PendingValue for the
 * graph side to consume. Line color is mirrored into a System.Drawing brush, ClassicBrush, which
 * is rebuilt on every LineColor change. Maximum and Minimum changes are reported through plain
 * delegate fields, not through redraws.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;

using System.Collections.ObjectModel;
using System;
using System.Windows.Controls;

namespace GraphControlTool.GraphControl
{
    public class GraphItem : Control 
    {
        /// <summary>
        /// This is the GDI+ counterpart of LineColor. The color callback disposes the old brush
        /// before replacing it, so code holding an earlier reference must not keep using it.
        /// </summary>
        internal System.Drawing.Brush ClassicBrush = new System.Drawing.SolidBrush(System.Drawing.Color.Blue);
        internal IList<GraphPoint> Items = new ObservableCollection<GraphPoint>();

        /// <summary>
        /// OnCurrentTickChanged fills this queue with one clone per effective CurrentTick change,
        /// in arrival order. Nothing in this class dequeues it.
        /// </summary>
        internal Queue<GraphPoint> PendingValue = new Queue<GraphPoint>();

        /// <summary>
        /// Hides the inherited FrameworkElement.Parent with a settable GraphControl reference.
        /// Every redraw request in this class goes through it and is skipped while it is null.
        /// </summary>
        public GraphControl Parent { get; set; }

        public GraphItem():base()
        {
        }

        /// <summary>
        /// Lets callers ask for a full chart redraw without knowing the owner. It does nothing
        /// while the item is not attached to a graph.
        /// </summary>
        public void RedrawChart()
        {
            if (Parent != null)
            {
                Parent.RedrawChart();
            }
        }

        #region Line related Properties
        public static DependencyProperty LineColorProperty = DependencyProperty.Register("LineColor", typeof(SolidColorBrush), typeof(GraphItem), new PropertyMetadata(new SolidColorBrush(Colors.Blue), LineColorChanged));

        private static void LineColorChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            GraphItem graphItem = obj as GraphItem;
            if (graphItem != null)
            {
                var color = graphItem.LineColor.Color;

                // Packs the WPF color into one ARGB int for System.Drawing, so the default opaque
                // blue (A 255, R 0, G 0, B 255) becomes 0xFF0000FF. Shifting A into the sign bit
                // makes any alpha of 128 or more a negative int, which FromArgb(int) reads as the
                // same ARGB bits.
                var colorValue = ((color.A << 24) | (color.R << 16) | (color.G << 8) | (color.B << 0));
                // Disposing before reassigning keeps exactly one live brush per item.
                graphItem.ClassicBrush.Dispose();
                graphItem.ClassicBrush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(colorValue));

                var graph = graphItem.Parent;
                if (graph != null)
                {
                    graph.RedrawChart();
                }
            }
        }

        public SolidColorBrush LineColor
        {
          get
          {
            return (SolidColorBrush) GetValue(LineColorProperty);
          }
          set
          {
            // The change callback runs inside SetValue, before Freeze. Values set from XAML or
            // bindings go straight to the dependency property and skip this wrapper, so they are
            // not frozen here.
            SetValue(LineColorProperty, value);
            value.Freeze();
          }
        }


        /// <summary>
        /// The default thickness is 1. A change only triggers a redraw, and this class does not
        /// read the value itself.
        /// </summary>
        public static DependencyProperty LineThicknessProperty = DependencyProperty.Register("LineThickness", typeof(double), typeof(GraphItem), new PropertyMetadata(1D,OnLineThicknessChanged));

        private static void OnLineThicknessChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            GraphItem graphItem = obj as GraphItem;
            if (graphItem != null)
            {
                var graph = graphItem.Parent;
                if (graph != null)
                {
                    graph.RedrawChart();
                }
            }
        }

        public double LineThickness
        {
            get
            {
                return (double) GetValue(LineThicknessProperty);
            }
            set
            {
                SetValue(LineThicknessProperty, value);
            }
        }

        public static DependencyProperty IsLineVisibleProperty = DependencyProperty.Register("IsLineVisible", typeof(bool), typeof(GraphItem), new PropertyMetadata(true, OnIsLineVisibleChanged));

        private static void OnIsLineVisibleChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            GraphItem graphItem = obj as GraphItem;
            if (graphItem != null)
            {
                var graph = graphItem.Parent;
                if (graph != null)
                {
                    graph.RedrawChart();
                }
            }
        }

        public bool IsLineVisible
        {
            get
            {
                return (bool) GetValue(IsLineVisibleProperty);
            }
            set
            {
                SetValue(IsLineVisibleProperty, value);
            }
        }


        #endregion Line related Properties

        #region サンプルデータ動的追加

        /// <summary>
        /// GraphPoint.Empty is the starting value, so it is never queued by itself; only later
        /// assignments reach the callback.
        /// </summary>
        public static DependencyProperty CurrentTickProperty = DependencyProperty.Register("CurrentTick", typeof(GraphPoint), typeof(GraphItem), new PropertyMetadata(GraphPoint.Empty, OnCurrentTickChanged));

        /// <summary>
        /// The property system calls this only when the value changes, so assigning the same
        /// GraphPoint instance twice queues it once, and a null assignment queues nothing. The
        /// clone, not the bound object, goes into the queue.
        /// </summary>
        private static void OnCurrentTickChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            var graphItem = (GraphItem)obj;
            if (graphItem.CurrentTick != null)
            {
                graphItem.PendingValue.Enqueue(graphItem.CurrentTick.Clone());
            }
        }

        public GraphPoint CurrentTick
        {
            get
            {
                return (GraphPoint)GetValue(CurrentTickProperty);
            }
            set
            {
                SetValue(CurrentTickProperty, value);
            }
        }


        internal Queue<GraphPoint> DrawValue = new Queue<GraphPoint>();
        internal GraphPoint LastTick = new GraphPoint();

        #endregion

        #region 系列名
        public static DependencyProperty ItemNameProperty = DependencyProperty.Register("ItemName", typeof(string), typeof(GraphItem), new PropertyMetadata(string.Empty));

        public string ItemName
        {
            get
            {
                return (string)GetValue(ItemNameProperty);
            }
            set
            {
                SetValue(ItemNameProperty, value);
            }
        }

        #endregion

        #region グラフ 上下値

        public static DependencyProperty MaximumProperty = DependencyProperty.Register("Maximum", typeof(double), typeof(GraphItem), new PropertyMetadata(100D, OnMaximumPropertyChanged));

        public double Maximum
        {
            get
            {
                return (double)GetValue(MaximumProperty);
            }
            set
            {
                SetValue(MaximumProperty, value);
            }
        }

        /// <summary>
        /// Starts as an empty handler so OnMaximumPropertyChanged can call it without a null check.
        /// Because it is a public field, assigning with = replaces the existing subscribers, while
        /// += adds to them.
        /// </summary>
        public EventHandler MaximumChanged = new EventHandler((s, e) => { });
        
        /// <summary>
        /// Raises MaximumChanged with the item as sender after every effective change, including
        /// changes that come from styles or bindings.
        /// </summary>
        private static void OnMaximumPropertyChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            GraphItem item = sender as GraphItem;
            item.MaximumChanged(item, EventArgs.Empty);
        }

        public static DependencyProperty MinimumProperty = DependencyProperty.Register("Minimum", typeof(double), typeof(GraphItem), new PropertyMetadata(0.0, OnMinimumPropertyChanged));

        public double Minimum
        {
            get
            {
                return (double)GetValue(MinimumProperty);
            }
            set
            {
                SetValue(MinimumProperty, value);
            }
        }

        public EventHandler MinimumChanged = new EventHandler((s, e) => { });

        /// <summary>
        /// Works like the maximum callback: a Minimum change notifies MinimumChanged and does not
        /// redraw by itself.
        /// </summary>
        private static void OnMinimumPropertyChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            GraphItem item = sender as GraphItem;
            item.MinimumChanged(item, EventArgs.Empty);
        }

        #endregion

        #region ツールチップ


        public static DependencyProperty ToolTipFormatProperty = DependencyProperty.Register("ToolTipFormat", typeof(string), typeof(GraphItem), new PropertyMetadata("0.0"));

        public string ToolTipFormat
        {
            get
            {
                return (string)GetValue(ToolTipFormatProperty);
            }
            set
            {
                SetValue(ToolTipFormatProperty, value);
            }
        }

        public static DependencyProperty IsToolTipVisibleProperty = DependencyProperty.Register("IsToolTipVisible", typeof(bool), typeof(GraphItem), new PropertyMetadata(true));

        public bool IsToolTipVisible
        {
            get
            {
                return (bool)GetValue(IsToolTipVisibleProperty);
            }
            set
            {
                SetValue(IsToolTipVisibleProperty, value);
            }
        }
        #endregion

        #region データソース

        /// <summary>
        /// The default is null. Unlike the line properties, this one has no change callback, so
        /// assigning a source does not trigger a redraw.
        /// </summary>
        public static DependencyProperty DataSourceProperty = DependencyProperty.Register("DataSource", typeof(IGraphDataSource), typeof(GraphItem), new PropertyMetadata(null));

        public IGraphDataSource DataSource
        {
            get
            {
                return (IGraphDataSource)GetValue(DataSourceProperty);
            }
            set
            {
                SetValue(DataSourceProperty, value);
            }
        }




        #endregion
    }
}
