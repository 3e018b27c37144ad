/*
 * Shows a sensor's live trend, threshold, persistence and logging curves in one graph control, and
 * lets the user set the visible time window in milliseconds. Init must be called once after
 * construction: it stores the sensor, subscribes to its events and builds the fixed trend and
 * threshold items. Each sensor handler runs its work through Dispatcher.Invoke, then adds,
 * removes, hides or shows graph items, which it finds by the type of each item's DataSource. The
 * handlers share currentTime, currentDataIndex, startTime and isPersistence, and the graph reads
 * them back through GetLastTime. Setting Duration clamps the value and pushes it to the graph,
 * every data source and the sensor; Dispose stops the redraw timer and detaches from the sensor.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GraphControlTool.GraphControl;
using SensorMonitorTool.Models;

namespace SensorMonitorTool.Controls
{
    public partial class GraphPanel : UserControl, INotifyPropertyChanged, IDisposable
    {
        const double DURATION_DEFAULT = 3000; // ms
        const double DURATION_MIN = 3000; // ms
        /// <summary>
        /// Upper bound of the window, 10 * 60 * 1000 = 600000 ms; with DURATION_MIN this gives the
        /// valid range of 3000 to 600000 ms.
        /// </summary>
        const double DURATION_MAX = 10 * 60 * 1000; // ms

        const double GRAPHLINE_THICKNESS = 3.0;

        /// <summary>
        /// Created lazily by StartRedrawTimer and kept across monitor stop and start; only
        /// CloseRedrawTimer, called from Dispose, sets it back to null.
        /// </summary>
        private System.Timers.Timer redrawTimer;

        /// <summary>
        /// Set by Init and cleared by Dispose(true); UpdateSensorPersistenceTime checks it for null
        /// because Duration can change before Init or after Dispose.
        /// </summary>
        private Sensor sensor;
        /// <summary>
        /// In persistence mode this is the time that GetLastTime subtracts from currentTime;
        /// GraphRestart and the segment rollover in sensor_DataReceived move it to currentTime.
        /// </summary>
        private DateTime startTime;
        private DateTime currentTime;
        /// <summary>
        /// Index of the latest sample in sensor.MonitorData; new persistence segments and restarts
        /// begin at this index.
        /// </summary>
        private int currentDataIndex;
        /// <summary>
        /// True between GraphStart and GraphStop; only then does a Duration change restart the
        /// graph.
        /// </summary>
        private bool graphDrawing;

        private bool isPersistence;
        /// <summary>
        /// Incremented for each new persistence segment; SetPersistenceGraphItemEndIndex only
        /// extends the source whose ID equals this value.
        /// </summary>
        private int currentPersistenceSourceID; // current pesistence data source id

        // グラフ設定
        private double duration = DURATION_DEFAULT;
        public double Duration
        {
            get { return duration; }
            // The order matters: clamp first, then notify the bindings, then push the value to the
            // graph items and the sensor, so that all of them see the same clamped value.
            set
            {
                // The cast to int drops any fraction before clamping, so 4500.7 becomes 4500, 1000
                // becomes 3000 and 900000 becomes 600000.
                duration = (int)value;
                if (duration < DURATION_MIN) duration = DURATION_MIN;
                if (duration > DURATION_MAX) duration = DURATION_MAX;
                OnPropertyChanged("Duration");
                OnPropertyChanged("DurationText");

                UpdateDurationTarget();

                // This also restarts the graph if it is drawing, so the new window starts from the
                // latest sample.
                UpdateGraphDuration();
                UpdateSensorPersistenceTime();
            }
        }

        public string DurationText
        {
            get
            {
                return Duration.ToString();
            }
            // Text that does not parse leaves Duration unchanged, and the refresh below then puts
            // the current value back into the text box. Text that does parse still goes through
            // the clamp, so typing 100 shows 3000.
            set
            {
                double newValue;
                if (double.TryParse(value, out newValue))
                {
                    Duration = newValue;
                }
                OnPropertyChanged("DurationText");

                UpdateDurationTarget();
            }
        }

        private void UpdateDurationTarget()
        {
            // UpdateTarget copies the bound source value back into the text box. This overwrites
            // text the user typed that was clamped or rejected.
            var expression = this.durationText.GetBindingExpression(TextBox.TextProperty);
            expression.UpdateTarget();
        }

        #region constructors

        public GraphPanel()
        {
            InitializeComponent();
            DataContext = this;

            InitGraph();
        }

        /// <summary>
        /// Sets the grid, the redraw interval and the initial window, and hands the graph
        /// GetLastTime as its clock, so the graph's notion of now comes from the sensor samples
        /// rather than the wall clock.
        /// </summary>
        private void InitGraph()
        {
            var graph = realGraph.Graph;
            graph.VerticalGridLineColor = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 204, 204, 204)); // 0xCCCCCC
            graph.HorizontalGridLineColor = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(255, 204, 204, 204));
            graph.VerticalGridLineCount = 10;
            graph.HorizontalGridLineCount = 14; // 1 degree per one line
            graph.RedrawInterval = ApplicationSetting.Object.GraphRedrawInterval;
            graph.IsScrollVisible = false;
            graph.IsTimeTextVisible = false;
            // Duration still holds DURATION_DEFAULT here, because the setter has not run yet.
            graph.Duration = TimeSpan.FromMilliseconds(Duration);
            graph.GetCurrentTime = GetLastTime;
        }

        /// <summary>
        /// The handlers are subscribed before the graph items are built; InitTrendGraphItem needs
        /// this.sensor already set, because the trend source is built from it.
        /// </summary>
        public void Init(Sensor sensor)
        {
            this.sensor = sensor;
            sensor.MonitorStarted += new EventHandler(sensor_MonitorStarted);
            sensor.MonitorStopped += new EventHandler(sensor_MonitorStopped);
            sensor.CommunicationFailed += new EventHandler<SensorCommunicationEventArgs>(sensor_CommunicationFailed);
            sensor.DataReceived += new EventHandler<SensorCommunicationEventArgs>(sensor_DataReceived);
            sensor.LoggingStarted += new EventHandler(sensor_LoggingStarted);
            sensor.LoggingStopped += new EventHandler<SensorLoggingEventArgs>(sensor_LoggingStopped);
            sensor.LoggingDataCleared += new EventHandler(sensor_LoggingDataCleared);
            sensor.PersistenceStarted += new EventHandler(sensor_PersistenceStarted);
            sensor.PersistenceStopped += new EventHandler(sensor_PersistenceStopped);

            InitTrendGraphItem();
        }
        #endregion

        #region trend graph

        /// <summary>
        /// Clears all items and axes, then rebuilds exactly one trend item and one threshold item
        /// plus one axis. Any logging or persistence items present at that point are dropped.
        /// </summary>
        private void InitTrendGraphItem()
        {
            var graph = realGraph.Graph;
            graph.Items.Clear();
            realGraph.AxisList.Clear();

            // trend data
            var trendItem = new GraphItem();
            // Every item added in this class uses the same -20 to 120 range, so all curves line up
            // with the single axis bound to the trend item.
            trendItem.Maximum = 120.0;
            trendItem.Minimum = -20.0;
            trendItem.LineColor = new System.Windows.Media.SolidColorBrush(ApplicationSetting.Object.PhotolepsyGraphColor.Color);
            trendItem.LineThickness = GRAPHLINE_THICKNESS;
            trendItem.IsLineVisible = true;
            trendItem.DataSource = new TrendDataSource(0, sensor, DataSourceType.Photolepsy);
            graph.Items.Add(trendItem);

            // thresh data
            var threshItem = new GraphItem();
            threshItem.Maximum = 120.0;
            threshItem.Minimum = -20.0;
            threshItem.LineColor = new System.Windows.Media.SolidColorBrush(ApplicationSetting.Object.ThreshGraphColor.Color);
            threshItem.LineThickness = GRAPHLINE_THICKNESS;
            // The threshold line starts hidden; sensor_MonitorStarted makes it visible through
            // ShowThreshGraphItem.
            threshItem.IsLineVisible = false;
            // Starts at value 0.0 with the current window. sensor_DataReceived later sets the
            // value from each sample's Threshold, and SetThreshGraphDuration keeps the window in
            // step.
            threshItem.DataSource = new ThreshDataSource(0.0, Duration, graph);
            graph.Items.Add(threshItem);

            // trend axis
            var trendAxis = new GraphAxis();
            trendAxis.TargetItem = trendItem;
            trendAxis.LineCount = 8;
            trendAxis.ValueFormat = "0";
            trendAxis.TextRotate = 0;
            trendAxis.Visibility = System.Windows.Visibility.Visible;
            trendAxis.Update(); // update axis text & line width.

            realGraph.AxisList.Add(trendAxis);
        }

        /// <summary>
        /// Hides rather than removes the trend item, so ShowTrendGraphItem can bring back the same
        /// item and its data source once persistence stops.
        /// </summary>
        private void HideTrendGraphItem()
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var trendDataSource = item.DataSource as TrendDataSource;
                if (trendDataSource != null)
                {
                    item.IsLineVisible = false;
                }
            }
        }

        private void ShowTrendGraphItem()
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var trendDataSource = item.DataSource as TrendDataSource;
                if (trendDataSource != null)
                {
                    item.IsLineVisible = true;
                }
            }
        }

        #endregion

        #region thresh graph

        private void SetThreshGraphValue(double value)
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var threshDataSource = item.DataSource as ThreshDataSource;
                if (threshDataSource != null)
                {
                    threshDataSource.Value = value;
                }
            }
        }

        private void SetThreshGraphDuration()
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var threshDataSource = item.DataSource as ThreshDataSource;
                if (threshDataSource != null)
                {
                    threshDataSource.Duration = Duration;
                }
            }
        }

        private void ShowThreshGraphItem()
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var threshDataSource = item.DataSource as ThreshDataSource;
                if (threshDataSource != null)
                {
                    item.IsLineVisible = true;
                }
            }
        }
        #endregion

        #region persistence graph

        /// <summary>
        /// Each persistence segment is its own item. Its source reads sensor data from startIndex
        /// onward and is given the current window so that it matches the other items.
        /// </summary>
        private GraphItem AddPersistenceGraphItem(int id, int startIndex)
        {
            var item = new GraphItem();
            item.Maximum = 120.0;
            item.Minimum = -20.0;
            item.LineColor = new System.Windows.Media.SolidColorBrush(ApplicationSetting.Object.PersistenceGraphColor.Color);
            item.LineThickness = GRAPHLINE_THICKNESS;
            item.IsLineVisible = true;
            item.DataSource = new PersistenceDataSource(id, sensor, startIndex, DataSourceType.Photolepsy)
            {
                Duration = Duration
            };
            realGraph.Graph.Items.Add(item);
            return item;
        }

        /// <summary>
        /// Removes only the first Photolepsy persistence item in Items order. In
        /// sensor_DataReceived this trims the count back to PersistenceGraphCountMax after each new
        /// segment is added.
        /// </summary>
        private void DeleteFirstPersistenceGraphItem()
        {
            var item = realGraph.Graph.Items.FirstOrDefault(x =>
            {
                var source = x.DataSource as PersistenceDataSource;
                if (source != null && source.Type == DataSourceType.Photolepsy)
                {
                    return true;
                }
                return false;
            });

            if (item != null)
            {
                realGraph.Graph.Items.Remove(item);
            }
        }

        private int GetPersistenceGraphItemCount()
        {
            int count = realGraph.Graph.Items.Count(x =>
            {
                var source = x.DataSource as PersistenceDataSource;
                if (source != null && source.Type == DataSourceType.Photolepsy)
                {
                    return true;
                }
                return false;
            });

            return count;
        }

        /// <summary>
        /// Applies to every persistence source, not only the current one. EndIndex is set to one
        /// below StartIndex, so the span is empty until the next sample extends it; for index 0
        /// this gives an EndIndex of -1.
        /// </summary>
        private void SetPersistenceGraphItemStartIndex(int index)
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var persistenceDataSource = item.DataSource as PersistenceDataSource;
                if (persistenceDataSource != null)
                {
                    persistenceDataSource.StartIndex = index;
                    persistenceDataSource.EndIndex = index - 1;
                }
            }
        }

        /// <summary>
        /// Extends only the current segment and returns its length in time. For example, a start
        /// sample at 10.0 s and an end sample at 13.0 s give 3000 ms, and with Duration 3000 the
        /// caller then starts a new segment.
        /// </summary>
        private TimeSpan SetPersistenceGraphItemEndIndex(int index)
        {
            TimeSpan range = TimeSpan.Zero;
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var persistenceDataSource = item.DataSource as PersistenceDataSource;
                if (persistenceDataSource != null && persistenceDataSource.ID == currentPersistenceSourceID)
                {
                    // update end index
                    persistenceDataSource.EndIndex = index;
                    // Both indexes are used directly on sensor.MonitorData, so they must refer to
                    // samples that the sensor has already stored.
                    var end = sensor.MonitorData[persistenceDataSource.EndIndex].Time;
                    range = TimeSpan.FromTicks(end.Ticks - sensor.MonitorData[persistenceDataSource.StartIndex].Time.Ticks);
                }
            }
            return range;
        }

        private void ClearPersistenceGraphItem()
        {
            var graph = realGraph.Graph;

            // desc
            for (int i = graph.Items.Count - 1; i >= 0; i--)
            {
                var item = graph.Items[i];
                if (item.DataSource is PersistenceDataSource)
                {
                    graph.Items.RemoveAt(i);
                }
            }
        }

        private void SetPersistenceGraphDuration()
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var persistenceDataSource = item.DataSource as PersistenceDataSource;
                if (persistenceDataSource != null)
                {
                    persistenceDataSource.Duration = Duration;
                }
            }
        }
        #endregion

        #region logging graph/data

        /// <summary>
        /// One item per logging index. Its color comes from the per-index setting, and its source
        /// gets the finished data list, the current window and the graph.
        /// </summary>
        private void AddLoggingGraphItem(int id, List<MonitorData> data)
        {
            var item = new GraphItem();
            item.Maximum = 120.0;
            item.Minimum = -20.0;
            item.LineColor = new System.Windows.Media.SolidColorBrush(ApplicationSetting.Object.GetLoggingGraphColor(id).Color);
            item.LineThickness = GRAPHLINE_THICKNESS;
            item.IsLineVisible = true;
            item.DataSource = new LoggingDataSource(id, data, Duration)
            {
                Graph = realGraph.Graph
            };
            realGraph.Graph.Items.Add(item);
        }

        /// <summary>
        /// Stops at the first match, so if two items share an ID, only the last one in Items order
        /// is removed.
        /// </summary>
        private void RemoveLoggingGraphItem(int id)
        {
            var graph = realGraph.Graph;
            for (int i = graph.Items.Count - 1; i >= 0; i--)
            {
                var item = graph.Items[i];
                var loggingDataSource = item.DataSource as LoggingDataSource;
                if (loggingDataSource != null && loggingDataSource.ID == id)
                {
                    graph.Items.RemoveAt(i);
                    break;
                }
            }
        }

        private void ClearLoggingGraphItem()
        {
            var graph = realGraph.Graph;

            // desc
            for (int i = graph.Items.Count - 1; i >= 0; i--)
            {
                var item = graph.Items[i];
                var loggingDataSource = item.DataSource as LoggingDataSource;
                if (loggingDataSource != null)
                {
                    graph.Items.RemoveAt(i);
                }
            }
        }

        private void SetLoggingGraphItemDuration()
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var loggingDataSource = item.DataSource as LoggingDataSource;
                if (loggingDataSource != null)
                {
                    loggingDataSource.Duration = Duration;
                }
            }
        }

        private void SetLoggingGraphItemStartTime(double startTime)
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                var loggingDataSource = item.DataSource as LoggingDataSource;
                if (loggingDataSource != null)
                {
                    loggingDataSource.StartTime = startTime;
                }
            }
        }
        #endregion

        /// <summary>
        /// A null match resets LastTick on every item; otherwise only the items the predicate
        /// accepts are reset.
        /// </summary>
        private void InitGraphItemLastTick(Predicate<GraphItem> match)
        {
            var graph = realGraph.Graph;
            foreach (var item in graph.Items)
            {
                if (match == null || match(item))
                {
                    item.LastTick = new GraphPoint();
                }
            }
        }

        /// <summary>
        /// Passes a default DateTime, that is tick 0. This fits GetLastTime, which in persistence
        /// mode counts time from zero.
        /// </summary>
        private void ResetStartTime()
        {
            var graph = realGraph.Graph;
            graph.SetStartTime(new DateTime());
        }

        /// <summary>
        /// Redraws first, then clears every item's LastTick and resets the shared time and index
        /// state before it sets graphDrawing. As a result, UpdateGraphDuration only restarts after
        /// this state is fresh.
        /// </summary>
        private void GraphStart()
        {
            GraphRedraw();

            InitGraphItemLastTick(null);

            currentPersistenceSourceID = 0;
            startTime = new DateTime();
            currentTime = startTime;
            currentDataIndex = 0;
            ResetStartTime();

            graphDrawing = true;
        }

        /// <summary>
        /// Moves startTime to the latest sample time, so in persistence mode GetLastTime starts
        /// again from zero. In that mode every persistence source also restarts at the current
        /// sample index.
        /// </summary>
        private void GraphRestart()
        {
            startTime = currentTime;
            if (isPersistence)
            {
                SetPersistenceGraphItemStartIndex(currentDataIndex);
            }
            InitGraphItemLastTick(null);

            ResetStartTime();
        }

        /// <summary>
        /// Only clears the flag; the items and the timer are left as they are.
        /// </summary>
        private void GraphStop()
        {
            graphDrawing = false;
        }

        private void GraphClear()
        {
            var graph = realGraph.Graph;
            graph.Clear();
        }

        private void GraphRedraw()
        {
            var graph = realGraph.Graph;
            graph.RedrawChart();
        }

        /// <summary>
        /// The timer is created once and reused by later starts; its interval comes from the same
        /// setting as the graph's RedrawInterval.
        /// </summary>
        private void StartRedrawTimer()
        {
            if (redrawTimer == null)
            {
                this.redrawTimer = new System.Timers.Timer();
                this.redrawTimer.Interval = ApplicationSetting.Object.GraphRedrawInterval;
                this.redrawTimer.Elapsed += new System.Timers.ElapsedEventHandler(redrawTimer_Elapsed);
            }
            this.redrawTimer.Start();
        }
        private void StopRedrawTimer()
        {
            if (this.redrawTimer != null)
            {
                this.redrawTimer.Stop();
            }
        }
        /// <summary>
        /// Stops the timer and detaches the handler before disposing, so no further Elapsed event
        /// reaches GraphRedraw. Setting the field to null lets a later StartRedrawTimer build a new
        /// timer.
        /// </summary>
        private void CloseRedrawTimer()
        {
            if (this.redrawTimer != null)
            {
                this.redrawTimer.Stop();
                this.redrawTimer.Elapsed -= new System.Timers.ElapsedEventHandler(redrawTimer_Elapsed);
                this.redrawTimer.Close();
                this.redrawTimer.Dispose();
                this.redrawTimer = null;
            }
        }
        /// <summary>
        /// Raised by System.Timers.Timer once per interval while the timer runs.
        /// </summary>
        private void redrawTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            GraphRedraw();
        }

        // Sensor Event handler
        private void sensor_MonitorStarted(object sender, EventArgs e)
        {
            // Invoke blocks until GraphStart has run on the dispatcher, so the state is reset
            // before the timer starts.
            this.Dispatcher.Invoke(new Action(GraphStart));
            StartRedrawTimer();
            ShowThreshGraphItem();
        }

        private void sensor_MonitorStopped(object sender, EventArgs e)
        {
            // The timer is stopped before the flag is cleared.
            StopRedrawTimer();
            this.Dispatcher.Invoke(new Action(GraphStop));

        }

        private void sensor_CommunicationFailed(object sender, SensorCommunicationEventArgs e)
        {
            this.Dispatcher.Invoke(new Action(GraphStop));
        }

        /// <summary>
        /// All sample handling runs on the dispatcher. Each sample updates the clock and index,
        /// refreshes the threshold, and in persistence mode extends the current segment or rolls
        /// over to a new one.
        /// </summary>
        private void sensor_DataReceived(object sender, SensorCommunicationEventArgs e)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                currentTime = new DateTime(e.Data.Time.Ticks);
                currentDataIndex = e.DataIndex;

                SetThreshGraphValue(e.Data.Threshold);
                // Only the threshold items have their LastTick reset on each sample; the LastTick
                // of the other items is left as it is.
                InitGraphItemLastTick(item => item.DataSource is ThreshDataSource);

                if (isPersistence)
                {
                    var range = SetPersistenceGraphItemEndIndex(e.DataIndex);

                    // Once the current segment covers the whole window, a new segment starts at
                    // this sample with the next ID. For example, with Duration 3000 a span of 3000
                    // ms or more triggers the rollover.
                    if (range.TotalMilliseconds >= Duration)
                    {
                        currentPersistenceSourceID++;
                        AddPersistenceGraphItem(currentPersistenceSourceID, e.DataIndex);

                        // debug
                        int itemCount = GetPersistenceGraphItemCount();
                        System.Diagnostics.Trace.WriteLine(string.Format("PersistenceGraph count={0}", itemCount));

                        // One item is added per rollover, so a single deletion brings the count
                        // from max + 1 back to max.
                        if (itemCount > ApplicationSetting.Object.PersistenceGraphCountMax)
                        {
                            System.Diagnostics.Trace.WriteLine("Delete persistence graph");
                            DeleteFirstPersistenceGraphItem();
                        }

                        // Restarts the persistence clock so that GetLastTime measures the new
                        // segment from zero.
                        startTime = currentTime;
                        ResetStartTime();
                    }
                }
            }
                ));
        }

        private void sensor_LoggingStarted(object sender, EventArgs e)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                GraphRestart();
                GraphRedraw();
            }
                ));
        }

        private void sensor_LoggingStopped(object sender, SensorLoggingEventArgs e)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                // Any item already shown for this logging index is removed first, so a repeated
                // stop for the same index replaces the curve instead of duplicating it.
                RemoveLoggingGraphItem(e.Index);
                AddLoggingGraphItem(e.Index, e.Data);

                GraphRestart();
                GraphRedraw();
            }
                ));
        }

        private void sensor_LoggingDataCleared(object sender, EventArgs e)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                ClearLoggingGraphItem();
                GraphRedraw();
            }
                ));
        }

        /// <summary>
        /// Hides the live trend and starts segment 0 at the latest sample.
        /// </summary>
        private void sensor_PersistenceStarted(object sender, EventArgs e)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                HideTrendGraphItem();

                currentPersistenceSourceID = 0;
                AddPersistenceGraphItem(currentPersistenceSourceID, currentDataIndex);
                GraphRestart();

                GraphRedraw();
            }
                ));

            // Set only after Invoke returns, so the GraphRestart inside the lambda still sees the
            // previous value. Segment 0, just created at currentDataIndex, is therefore left as it
            // is.
            isPersistence = true;
        }

        private void sensor_PersistenceStopped(object sender, EventArgs e)
        {
            this.Dispatcher.Invoke(new Action(() =>
            {
                ClearPersistenceGraphItem();
                ShowTrendGraphItem();

                // The flag is cleared before GraphRestart, so the restart skips the persistence
                // start-index step and GetLastTime returns the raw sample time again.
                isPersistence = false;
                GraphRestart();
                GraphRedraw();
            }
                ));
        }

        private void UpdateSensorPersistenceTime()
        {
            if (sensor != null)
            {
                sensor.SetPersistenceTime(Duration);
            }
        }

        /// <summary>
        /// Pushes the window to the graph and to the threshold, logging and persistence sources. It
        /// then redraws, and restarts if drawing so that the new window is measured from the latest
        /// sample.
        /// </summary>
        private void UpdateGraphDuration()
        {
            realGraph.Graph.Duration = TimeSpan.FromMilliseconds(Duration);
            SetThreshGraphDuration();
            SetLoggingGraphItemDuration();
            SetPersistenceGraphDuration();

            GraphRedraw();

            if (graphDrawing)
            {
                GraphRestart();
            }
        }

        /// <summary>
        /// The graph's clock. In persistence mode it returns the time since startTime as a DateTime
        /// counted from tick 0; for example, currentTime at 12 s and startTime at 9 s give 3 s.
        /// Otherwise it returns the latest sample time.
        /// </summary>
        private DateTime GetLastTime()
        {
            if (isPersistence)
            {
                return new DateTime(currentTime.Ticks - startTime.Ticks);
            }
            else
            {
                return currentTime;
            }
        }

        #region INotifyPropertyChanged Members

        /// <summary>
        /// Starts with an empty handler, so the event is never null and OnPropertyChanged can raise
        /// it without a check.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = (s, e) => { };

        private void OnPropertyChanged(string name)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(name));
        }
        #endregion

        #region IDisposable Members

        /// <summary>
        /// The finalizer passes false, and Dispose(bool) does nothing for false, so the timer and
        /// the sensor subscriptions are released only through an explicit Dispose call.
        /// </summary>
        ~GraphPanel()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            if (disposing)
            {
                CloseRedrawTimer();
                if (this.sensor != null)
                {
                    // Removing a newly created delegate works because delegates compare equal when
                    // they share the same target and method.
                    sensor.MonitorStarted -= new EventHandler(sensor_MonitorStarted);
                    sensor.MonitorStopped -= new EventHandler(sensor_MonitorStopped);
                    sensor.CommunicationFailed -= new EventHandler<SensorCommunicationEventArgs>(sensor_CommunicationFailed);
                    sensor.DataReceived -= new EventHandler<SensorCommunicationEventArgs>(sensor_DataReceived);
                    sensor.LoggingStarted -= new EventHandler(sensor_LoggingStarted);
                    sensor.LoggingStopped -= new EventHandler<SensorLoggingEventArgs>(sensor_LoggingStopped);
                    sensor.LoggingDataCleared -= new EventHandler(sensor_LoggingDataCleared);
                    sensor.PersistenceStarted -= new EventHandler(sensor_PersistenceStarted);
                    sensor.PersistenceStopped -= new EventHandler(sensor_PersistenceStopped); 
                    sensor = null;
                }
            }
        }

        #endregion

        /// <summary>
        /// Pressing Return or leaving the box commits the typed text. Both routes go through
        /// UpdateDurationSource, which pushes the text into the bound source property, where it is
        /// parsed and clamped.
        /// </summary>
        private void DurationText_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                UpdateDurationSource();
            }
        }

        private void DurationText_LostFocus(object sender, RoutedEventArgs e)
        {
            UpdateDurationSource();
        }

        private void UpdateDurationSource()
        {
            var expression = this.durationText.GetBindingExpression(TextBox.TextProperty);
            expression.UpdateSource();
        }
    }
}
