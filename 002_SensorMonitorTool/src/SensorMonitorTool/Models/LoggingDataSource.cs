/*
 * Turns a list of MonitorData records into graph points whose times are stretched onto a fixed
 * span. The constructor copies the records into drawData, thinning long lists to min/max pairs,
 * and records the earliest and latest time in milliseconds. The indexer, ToArray and the
 * enumerator all read drawData and rescale each time with the same formula. The enumerator shares
 * oldIndex with the source, so each new enumeration resumes near where the previous one stopped
 * rather than at zero.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using GraphControlTool.GraphControl;
using System.Diagnostics;

namespace SensorMonitorTool.Models
{
    /// <summary>
    /// Logging Data Source(Logging Graph Data Source)
    /// </summary>
    public class LoggingDataSource : IGraphDataSource, IEnumerable
    {
        /// <summary>
        /// Threshold above which the constructor thins Data, not a hard cap: each bucket adds two
        /// entries, so 5000 records give 1000 buckets and 2000 points.
        /// </summary>
        private const int DATACOUNT_MAX = 1000;
        /// <summary>
        /// Index Old.
        /// </summary>
        public long oldIndex
        {
            // Position shared with DataSourceEnumerator: its constructor reads the value to choose
            // the first index and then sets it to drawData.Count, and each read of Current
            // overwrites it with the current position.
            get;
            set;
        }

        /// <summary>
        /// Data Minimum time
        /// </summary>
        public double minTime
        {
            // The constructor sets this to the earliest drawData time in milliseconds; it stays
            // double.MaxValue, with maxTime at double.MinValue, when drawData is empty.
            get;
            set;
        }

        /// <summary>
        /// Max data time
        /// </summary>
        public double maxTime
        {
            get;
            set;
        }
        /// <summary>
        /// ID
        /// </summary>
        public int ID
        {
            get;
            set;
        }
        /// <summary>
        /// Measurement Data
        /// </summary>
        public List<MonitorData> Data
        {
            get;
            set;
        }
        /// <summary>
        /// Duration(ms)
        /// </summary>
        public double Duration
        {
            // Span in milliseconds onto which the range from the earliest to the latest sample
            // time is stretched.
            get;
            set;
        }
        /// <summary>
        /// StartTime
        /// </summary>
        public double StartTime
        {
            // Offset in milliseconds that the indexer adds to each rescaled time; the enumerator
            // adds Graph.startTime instead.
            get;
            set;
        }
        /// <summary>
        /// Graph Control
        /// </summary>
        public GraphControl Graph
        {
            // Current reads startTime and Duration from this property, so a null value ends in the
            // catch and gives a default GraphPoint.
            get;
            set;
        }
        /// <summary>
        /// The points actually served: the same records as Data when it has at most DATACOUNT_MAX
        /// entries, otherwise the thinned copy.
        /// </summary>
        private List<MonitorData> drawData = new List<MonitorData>();

        public LoggingDataSource(int id, List<MonitorData> data, double duration)
        {
            ID = id;
            Data = data;
            Duration = duration;

            #region Caution: to control the size of the data
            //Data.Count > 1000 in case of improving the cost of the rendering in order to thin out
            if (Data.Count > DATACOUNT_MAX)
            {
                // Integer division gives the bucket size, so 2500 records give a ratio of 2 and
                // 1250 buckets of two.
                int dataCntRatio = Data.Count / DATACOUNT_MAX;

                for (int i = 0; i < Data.Count; i+=dataCntRatio)
                {
                    //Before and after fluctuations in data, there is a risk of missing the peaks, to remember the previous peak
                    MonitorData max = Data[i];
                    MonitorData min = Data[i];

                    for (int j = i + 1; j < i + dataCntRatio && j < Data.Count; j++)
                    {
                        if (Data[j].PhotolepsyPct < min.PhotolepsyPct)
                        {
                            min = Data[j];
                        }
                        if (Data[j].PhotolepsyPct > max.PhotolepsyPct)
                        {
                            max = Data[j];
                        }
                    }

                    // In time order, so the line never runs backward.
                    drawData.Add(min.Time <= max.Time ? min : max);
                    drawData.Add(min.Time <= max.Time ? max : min);
                }
            }
            else
            {
                drawData.AddRange(Data);
            }
            #endregion

            minTime = double.MaxValue;
            maxTime = double.MinValue;
            foreach (MonitorData data2 in drawData)
            {
                if (data2.Time.TotalMilliseconds < minTime)
                {
                    minTime = data2.Time.TotalMilliseconds;
                }
                if (data2.Time.TotalMilliseconds > maxTime)
                {
                    maxTime = data2.Time.TotalMilliseconds;
                }
            }
        }
        /// <summary>
        /// Return an enumerator for itself
        /// </summary>
        /// <returns>.NET Enumerator</returns>
        public IEnumerator GetEnumerator()
        {
            return new DataSourceEnumerator(this);
        }
        /// <summary>
        /// Enumerator
        /// </summary>
        private sealed class DataSourceEnumerator : IEnumerator
        {
            private LoggingDataSource dataSource;
            private long count;
            private long pos = -1;
            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="dataSource">LoggingDataSource</param>
            public DataSourceEnumerator(LoggingDataSource dataSource)
            {
                this.dataSource = dataSource;

                // Does not exist Data
                if (dataSource.drawData.Count <= 0)
                {
                    return;
                }

                count = dataSource.drawData.Count;
                long countDelta = count - this.dataSource.oldIndex;
                // countDelta exceeds count only when oldIndex is negative; capping it keeps pos at
                // -1, so enumeration starts from index 0.
                if (countDelta > count)
                {
                    countDelta = count;
                }
                // pos lands one before oldIndex, so the first MoveNext yields index oldIndex.
                // Because Current then stores pos back into oldIndex, a full pass over 3 points
                // leaves oldIndex at 2, and the next enumerator starts again at index 2. An
                // oldIndex at or past count makes MoveNext return false at once.
                pos = count - countDelta - 1;
                this.dataSource.oldIndex = count;
            }

            public object Current
            {
                get
                {
                    //Ask for the current record
                    if (dataSource.drawData.Count > pos)
                    {
                        MonitorData data = dataSource.drawData[(int)pos];
                        // The time is rescaled so that minTime maps to 0 and maxTime to Duration:
                        // with minTime 1000, maxTime 3000 and Duration 10000, a sample at 2000 ms
                        // becomes 5000 ms. If maxTime equals minTime the result is NaN,
                        // TimeSpan.FromMilliseconds throws, and the catch handles it.
                        try
                        {
                            // Time normalization
                            double dblNormalizationTime = ((data.Time.TotalMilliseconds - dataSource.minTime) * dataSource.Duration) / (dataSource.maxTime - dataSource.minTime);

                            #region Does not exceed the maximum time out-of-bounds
                            TimeSpan time = TimeSpan.FromTicks(dataSource.Graph.startTime.Ticks + TimeSpan.FromMilliseconds(dblNormalizationTime).Ticks);
                            TimeSpan endTime = TimeSpan.FromTicks(dataSource.Graph.startTime.Ticks + dataSource.Graph.Duration.Ticks);
                            // The time is clamped to startTime plus Graph.Duration, so when this
                            // source's Duration is longer than the graph's, its late points pile
                            // up on the right edge.
                            if (time.Ticks > endTime.Ticks)
                            {
                                time = endTime;
                            }
                            #endregion

                            GraphPoint point = new GraphPoint(time, data.PhotolepsyPct);

                            dataSource.oldIndex = pos;

                            return point;
                        }
                        catch (Exception e)
                        {
                            Trace.WriteLine(string.Format("{0} {1}", e.Message, e.StackTrace));
                            Trace.WriteLine(string.Format("data.Time={0} minTime={1} maxTime={2} Duration={3}", data.Time.TotalMilliseconds, dataSource.minTime, dataSource.maxTime, dataSource.Duration));
                        }                        
                    }
                    // Reached when pos is past the end or the try failed, so callers get a default
                    // GraphPoint instead of an exception.
                    return new GraphPoint();
                }
            }

            public bool MoveNext()
            {
                if (pos + 1 < count)
                {
                    pos++;
                    return true;
                }
                return false;
            }

            public void Reset()
            {
                // Changes only the shared oldIndex and not pos, so it moves where the next
                // enumerator starts rather than this one.
                dataSource.oldIndex = 0;
            }
        }
        /// <summary>
        /// Graph point at the index
        /// </summary>
        /// <param name="index">Index</param>
        /// <returns>Graph Point</returns>
        public GraphPoint this[int index]
        {
            get
            {
                if (drawData.Count <= index)
                {
                    throw new Exception("Index over");
                }

                //Time Normalization
                if (maxTime != minTime)
                {
                    // Reached only when the times differ, so there is no division by zero; unlike
                    // Current, the result is offset by StartTime and is not clamped to the graph's
                    // end.
                    try
                    {
                        MonitorData data = drawData[index];
                        double ms = ((data.Time.TotalMilliseconds - minTime) * Duration) / (maxTime - minTime);
                        ms += StartTime;
                        GraphPoint point = new GraphPoint(TimeSpan.FromMilliseconds(ms), data.PhotolepsyPct);

                        return point;
                    }
                    catch (Exception e)
                    {
                        Trace.WriteLine(string.Format("{0} {1}", e.Message, e.StackTrace));
                    }
                }
                return new GraphPoint();
            }
        }
        public int Count
        {
            get 
            {
                // Counts drawData, so after thinning this is the number of plotted points, not the
                // number of records in Data.
                return drawData.Count;
            }
        }
        /// <summary>
        /// Converting GraphPoint to an array
        /// </summary>
        /// <returns>GraphPoint Array</returns>
        public IList<GraphPoint> ToArray()
        {
            List<GraphPoint> list = new List<GraphPoint>();

            // Goes through the indexer, so the list uses StartTime offsets and holds default
            // points wherever the indexer fell back.
            for (int i = 0; i < Count; i++)
            {
                list.Add(this[i]);
            }

            return list;
        }
    }
}
