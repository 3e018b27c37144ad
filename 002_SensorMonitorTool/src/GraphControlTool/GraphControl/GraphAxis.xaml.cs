/*
 * Draws a vertical graph axis for one GraphItem. Update turns the item's Maximum and Minimum into
 * the bound MaxValue, CenterValue and MinValue texts, then rebuilds the horizontal lines in
 * LineArea and the number labels in NumberArea from LineCount. The four button handlers shift or
 * stretch the item's range by TuningStep, and UpdateGraph then refreshes the axis and asks the
 * item to redraw its chart. UserControl_SizeChanged offsets NumberArea so that the label centres
 * sit on the top and bottom lines. None of the dependency properties has a change callback, so a
 * new LineCount or TargetItem shows only after Update is called.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;

namespace GraphControlTool.GraphControl
{
    /// <summary>
    /// GraphAxis.xaml の相互作用ロジック
    /// </summary>
    public partial class GraphAxis : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Font size of every label made by CreateNumberText.
        /// </summary>
        private const double FONT_SIZE = 15;
        /// <summary>
        /// Axis units that each button press adds to or takes from Maximum and/or Minimum.
        /// </summary>
        private const int TuningStep = 2;

        /// <summary>
        /// Starts with an empty handler, so OnPropertyChanged can raise the event without a null
        /// check.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };

        /// <summary>
        /// The graph whose range and line colour the axis shows. Update falls back to "0.0" texts
        /// while this is null, but the button handlers dereference it directly.
        /// </summary>
        public GraphItem TargetItem
        {
            get { return (GraphItem)GetValue(TargetItemProperty); }
            set { SetValue(TargetItemProperty, value); }
        }

        /// <summary>
        /// Display texts written by Update for the XAML bindings; the control never reads them
        /// back.
        /// </summary>
        public string MaxValue
        {
            get { return (string)GetValue(MaxValueProperty); }
            set { SetValue(MaxValueProperty, value); }
        }
        public string CenterValue
        {
            get { return (string)GetValue(CenterValueProperty); }
            set { SetValue(CenterValueProperty, value); }
        }
        public string MinValue
        {
            get { return (string)GetValue(MinValueProperty); }
            set { SetValue(MinValueProperty, value); }
        }


        /// <summary>
        /// .NET numeric format string for the displayed values. When it is empty, Update uses
        /// "0.0", while CreateNumberText passes it to ToString unchanged.
        /// </summary>
        public string ValueFormat
        {
            get { return (string)GetValue(ValueFormatProperty); }
            set { SetValue(ValueFormatProperty, value); }
        }

        public double LineWidth
        {
            get { return (double)GetValue(LineWidthProperty); }
            set { SetValue(LineWidthProperty, value); }
        }

        /// <summary>
        /// Angle in degrees, applied to each label as a LayoutTransform, so a rotated label also
        /// takes up its rotated size in the layout.
        /// </summary>
        public double TextRotate
        {
            get { return (double)GetValue(TextRotateProperty); }
            set { SetValue(TextRotateProperty, value); }
        }

        /// <summary>
        /// Number of horizontal lines and labels, top and bottom included. A value of 2 or less
        /// leaves CenterValue empty, and 0 or less draws no lines.
        /// </summary>
        public int LineCount
        {
            get { return (int)GetValue(LineCountProperty); }
            set { SetValue(LineCountProperty, value); }
        }

        /// <summary>
        /// Registered without change callbacks. The defaults are a null item, empty strings, a
        /// LineWidth of 30, no rotation and three lines.
        /// </summary>
        private static readonly DependencyProperty TargetItemProperty =
           DependencyProperty.Register(
               "TargetItem",
               typeof(GraphItem),
               typeof(GraphAxis),
               new PropertyMetadata((GraphItem)null));
        private static readonly DependencyProperty MaxValueProperty =
            DependencyProperty.Register(
                "MaxValue",
                typeof(string),
                typeof(GraphAxis),
                new PropertyMetadata(string.Empty));
        private static readonly DependencyProperty CenterValueProperty =
            DependencyProperty.Register(
                "CenterValue",
                typeof(string),
                typeof(GraphAxis),
                new PropertyMetadata(string.Empty));
        private static readonly DependencyProperty MinValueProperty =
            DependencyProperty.Register(
                "MinValue",
                typeof(string),
                typeof(GraphAxis),
                new PropertyMetadata(string.Empty));
        private static readonly DependencyProperty ValueFormatProperty =
           DependencyProperty.Register(
               "ValueFormat",
               typeof(string),
               typeof(GraphAxis),
               new PropertyMetadata(string.Empty));
        private static readonly DependencyProperty LineWidthProperty =
           DependencyProperty.Register(
               "LineWidth",
               typeof(double),
               typeof(GraphAxis),
               new PropertyMetadata(30d));
        private static readonly DependencyProperty TextRotateProperty =
           DependencyProperty.Register(
               "TextRotate",
               typeof(double),
               typeof(GraphAxis),
               new PropertyMetadata(0d));
        private static readonly DependencyProperty LineCountProperty =
           DependencyProperty.Register(
               "LineCount",
               typeof(int),
               typeof(GraphAxis),
               new PropertyMetadata(3));

        public GraphAxis()
        {
            InitializeComponent();
            // Makes the control its own binding source, so the XAML bindings to MaxValue and the
            // others resolve here instead of to a DataContext inherited from the parent.
            DataContext = this;
        }


        /// <summary>
        /// Margins are recomputed only when the control's size changes, not when UpdateLabel
        /// rebuilds the labels, so they use the label heights present at the last resize.
        /// </summary>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            var topMargin = 0.0;
            var bottomMargin = 0.0;
            // The first and last children are the labels for the top and the bottom row; with no
            // labels yet, the margins stay zero.
            if (NumberArea.Children.Count > 0)
            {
                var topText = NumberArea.Children[0] as TextBlock;
                if (topText != null)
                    topMargin = -topText.ActualHeight * 0.5;
                var bottomText = NumberArea.Children[NumberArea.Children.Count - 1] as TextBlock;
                if (bottomText != null)
                    bottomMargin = -bottomText.ActualHeight * 0.5;
            }
            NumberArea.Margin = new Thickness(0, topMargin, 0, bottomMargin);
        }

        /// <summary>
        /// 縦軸の表示最大値・中央値・最小値情報を更新
        /// </summary>
        public void Update()
        {
            // 表示データがない場合、0を表示
            if (TargetItem == null || Double.IsNaN(TargetItem.Maximum) || Double.IsNaN(TargetItem.Minimum))
            {
                // This branch does not rebuild the lines and labels, so those drawn by the last
                // full Update stay on screen.
                MaxValue = "0.0";
                CenterValue = "0.0";
                MinValue = "0.0";
            }
            else
            {
                string format = ValueFormat;
                if (format == "")
                    format = "0.0";
                // If ToString rejects the format with an exception, the format falls back to
                // "0.0", and that replacement is also used for MinValue and CenterValue; the
                // message goes to the trace listeners.
                try
                {
                    MaxValue = TargetItem.Maximum.ToString(format);
                }
                catch (Exception e)
                {
                    format = "0.0";
                    MaxValue = TargetItem.Maximum.ToString(format);
                    Trace.WriteLine(e.Message);
                }
                MinValue = TargetItem.Minimum.ToString(format);
                // The middle text is the midpoint of the range: Minimum 2 and Maximum 10 give
                // "6.0" with the default format. With two lines or fewer there is no middle line,
                // so the text is empty.
                if (LineCount > 2)
                    CenterValue = (TargetItem.Minimum + (TargetItem.Maximum - TargetItem.Minimum) / 2).ToString(format);
                else
                    CenterValue = "";
                // Both rebuilds read TargetItem, so they run only in this branch, where it is
                // known to be non-null.
                UpdateLine();
                UpdateLabel();
            }
        }

        //行を更新
        private void UpdateLine()
        {
            // Clearing first keeps repeated Update calls from stacking lines and rows.
            LineArea.Children.Clear();
            LineArea.RowDefinitions.Clear();
            if (LineCount > 0)
            {
                {
                    // Top line, placed in row 0 before any row definitions exist and aligned to
                    // the top edge. Stretch Fill on a 0-to-1 segment makes it span the cell's
                    // width.
                    var line = new Line()
                    {
                        X1 = 0,
                        X2 = 1,
                        Y1 = 0,
                        Y2 = 0,
                        Stretch = Stretch.Fill,
                        Stroke = TargetItem.LineColor,
                        StrokeThickness = 1
                    };
                    line.HorizontalAlignment = HorizontalAlignment.Right;
                    line.VerticalAlignment = VerticalAlignment.Top;
                    Grid.SetRow(line, LineArea.RowDefinitions.Count);
                    LineArea.Children.Add(line);
                }

                // Each pass adds one row, then puts a top-aligned line at index Count, the row
                // after the one just added; Grid draws an index past the last row in the last row.
                // With LineCount 3 two rows exist, and the loop's lines go to rows 1 and 2, the
                // latter drawn in row 1.
                for (int i = 0; i < LineCount - 1; i++)
                {
                    var line = new Line()
                    {
                        X1 = 0,
                        X2 = 1,
                        Y1 = 0,
                        Y2 = 0,
                        Stretch = Stretch.Fill,
                        Stroke = TargetItem.LineColor,
                        StrokeThickness = 1
                    };
                    line.HorizontalAlignment = HorizontalAlignment.Right;
                    line.VerticalAlignment = VerticalAlignment.Top;
                    LineArea.RowDefinitions.Add(new RowDefinition());
                    Grid.SetRow(line, LineArea.RowDefinitions.Count);
                    LineArea.Children.Add(line);
                }

                // Bottom line, aligned to the lower edge of the last row so that it closes the
                // axis at the bottom.
                if (LineCount > 0)
                {
                    var line = new Line()
                    {
                        X1 = 0,
                        X2 = 1,
                        Y1 = 0,
                        Y2 = 0,
                        Stretch = Stretch.Fill,
                        Stroke = TargetItem.LineColor,
                        StrokeThickness = 1
                    };
                    line.HorizontalAlignment = HorizontalAlignment.Right;
                    line.VerticalAlignment = VerticalAlignment.Bottom;
                    Grid.SetRow(line, LineArea.RowDefinitions.Count);
                    LineArea.Children.Add(line);
                }

                {
                    // Vertical spine at the right edge, spanning every row when there are any. It
                    // uses the fixed label colour instead of TargetItem.LineColor.
                    var line = new Line()
                    {
                        X1 = 0,
                        X2 = 0,
                        Y1 = 0,
                        Y2 = 1,
                        Stretch = Stretch.Fill,
                        Stroke = new SolidColorBrush(Color.FromArgb(255, 0, 113, 188)),
                        StrokeThickness = 1
                    };
                    line.HorizontalAlignment = HorizontalAlignment.Right;
                    line.VerticalAlignment = VerticalAlignment.Top;
                    if (LineArea.RowDefinitions.Count > 0)
                        Grid.SetRowSpan(line, LineArea.RowDefinitions.Count);
                    LineArea.Children.Add(line);
                }
            }
        }

        //数値を更新
        private void UpdateLabel()
        {
            NumberArea.Children.Clear();
            NumberArea.RowDefinitions.Clear();
            // Divides the range into LineCount - 1 equal steps, from Maximum at the top line down;
            // with Minimum 0, Maximum 100 and LineCount 3 the labels are 100, 50 and 0. A
            // LineCount of 1 divides by zero, which gives Infinity or NaN rather than throwing.
            var step = (TargetItem.Maximum - TargetItem.Minimum) / (LineCount - 1);
            var value = TargetItem.Maximum;
            // Rows alternate between an Auto row for each label and a star row between neighbours;
            // for LineCount 3 the rows are Auto, star, Auto, star, Auto, with labels in rows 0, 2
            // and 4. The equal star rows space the labels evenly.
            for (int i = 0; i < LineCount; i++)
            {
                if (i != 0)
                {
                    NumberArea.RowDefinitions.Add(new RowDefinition());
                    value -= step;
                }
                var tb = CreateNumberText(value);
                if (i == LineCount - 1)
                    tb.Visibility = Visibility.Hidden;
                // The row index is read before the Auto row is added, so it matches the row added
                // next.
                tb.SetValue(Grid.RowProperty, NumberArea.RowDefinitions.Count);
                
                var r = new RowDefinition();
                r.Height = GridLength.Auto;
                NumberArea.RowDefinitions.Add(r);
                NumberArea.Children.Add(tb);
                
            }
        }
        //テキストオブジェクト
        private TextBlock CreateNumberText(double value)
        {
            // Formats with ValueFormat as it stands, not with the "0.0" fallback chosen in Update.
            var textBlock = new TextBlock()
            {
                Text = value.ToString(ValueFormat),
                VerticalAlignment = VerticalAlignment.Top,
                HorizontalAlignment = HorizontalAlignment.Right,
                Foreground = new SolidColorBrush(Color.FromArgb(255, 0, 113, 188)),
                FontSize = FONT_SIZE,
                RenderTransformOrigin = new Point(0.5, 0.5),
                LayoutTransform = new RotateTransform() { Angle = TextRotate }
            };
            return textBlock;
        }

        /// <summary>
        /// Shared finish of the four button handlers; TargetItem is rechecked before the chart is
        /// redrawn.
        /// </summary>
        private void UpdateGraph()
        {
            Update();
            if(TargetItem!=null)
            TargetItem.RedrawChart();
        }
        /// <summary>
        /// Adds TuningStep unless the value is already Double.MaxValue; a NaN fails the comparison
        /// and is returned unchanged.
        /// </summary>
        private double IncrementStep(double value)
        {
            if (value < Double.MaxValue)
                value = value + TuningStep;
            return value;
        }
        /// <summary>
        /// Mirror of IncrementStep at the Double.MinValue end; a NaN is returned unchanged.
        /// </summary>
        private double DecrementStep(double value)
        {
            if (value > Double.MinValue)
                value = value - TuningStep;
            return value;
        }

        /// <summary>
        /// スケール調整ボタン押下イベント
        /// </summary>
        /// <param name="sender">GraphAxisのボタン</param>
        /// <param name="e">RoutedEventArgs</param>
        private void ScaleUp_Click(object sender, RoutedEventArgs e)
        {
            // Widens the range by TuningStep at each end: Maximum 10 and Minimum 0 become 12 and
            // -2.
            TargetItem.Maximum = IncrementStep(TargetItem.Maximum);
            TargetItem.Minimum = DecrementStep(TargetItem.Minimum);
            UpdateGraph();
        }
        /// <summary>
        /// スケール調整ボタン押下イベント
        /// </summary>
        /// <param name="sender">GraphAxisのボタン</param>
        /// <param name="e">RoutedEventArgs</param>
        private void ScaleDown_Click(object sender, RoutedEventArgs e)
        {
            var max = TargetItem.Maximum;
            var min = TargetItem.Minimum;
            max = DecrementStep(max);
            min = IncrementStep(min);
            
            // Narrows the range only while Maximum stays at least Minimum: 10 and 0 become 8 and
            // 2, but 3 and 1 would become 1 and 3, so the range is kept and only the redraw runs.
            if (max >= min)
            {
                TargetItem.Maximum = max;
                TargetItem.Minimum = min;
            }
            UpdateGraph();
        }

        /// <summary>
        /// オフセット調整ボタン押下イベント
        /// </summary>
        /// <param name="sender">GraphAxisのボタン</param>
        /// <param name="e">RoutedEventArgs</param>
        private void OffsetUp_Click(object sender, RoutedEventArgs e)
        {
            // Shifts the whole range up and keeps its span: 10 and 0 become 12 and 2.
            TargetItem.Maximum = IncrementStep(TargetItem.Maximum);
            TargetItem.Minimum = IncrementStep(TargetItem.Minimum);
            UpdateGraph();
        }
        /// <summary>
        /// オフセット調整ボタン押下イベント
        /// </summary>
        /// <param name="sender">GraphAxisのボタン</param>
        /// <param name="e">RoutedEventArgs</param>
        private void OffsetDown_Click(object sender, RoutedEventArgs e)
        {
            // Shifts the whole range down: 10 and 0 become 8 and -2.
            TargetItem.Maximum = DecrementStep(TargetItem.Maximum);
            TargetItem.Minimum = DecrementStep(TargetItem.Minimum);
            UpdateGraph();
        }

        private void OnPropertyChanged( string name )
        {
          PropertyChanged( this, new PropertyChangedEventArgs( name ) );
        }
    }
}
