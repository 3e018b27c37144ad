/*
 * Serves a slice of a Sensor's recorded MonitorData, from StartIndex to EndIndex inclusive, as
 * graph points for log replay. The Type given to the constructor picks the value: the threshold
 * series takes the threshold of the last record in the whole list, and the other series takes each
 * record's PhotolepsyPct. Enumeration yields points timed from the slice's first record. The
 * shared oldIndex makes each new enumerator start near where the previous one stopped, so repeated
 * passes over a growing slice skip points already read.
 */
using GraphControlTool.GraphControl;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SensorMonitorTool.Models
{
    /// <summary>
    /// ログ再生用のデータソース
    /// </summary>
    class PersistenceDataSource : IGraphDataSource, IEnumerable
    {
        /// <summary>
        /// Enumerator
        /// </summary>
        private sealed class DataSourceEnumerator : IEnumerator
        {
            /// <summary>
            /// 表示するポイント数
            /// </summary>
            private long count;
            /// <summary>
            /// データ POS
            /// </summary>
            private long pos = -1;
            private PersistenceDataSource dataSource;

            /// <summary>
            /// イテレータクラス
            /// </summary>
            /// <param name="dataSource">対象インスタンス</param>
            public DataSourceEnumerator(PersistenceDataSource dataSource)
            {
                this.dataSource = dataSource;
                if (dataSource.Sensor != null && dataSource.Sensor.MonitorData.Count > 0)
                {
                    // Slice length. EndIndex starts at StartIndex - 1, so a new source has a count
                    // of 0 and yields nothing.
                    this.count = dataSource.EndIndex - dataSource.StartIndex+1;
                    //最新データを表示する
                    long over = count - this.dataSource.oldIndex;
                    // Only a negative oldIndex makes over exceed count; the clamp then starts the
                    // pass at the beginning.
                    if (over > count)
                        over = count;
                    // Resumes at oldIndex. With count 10 and oldIndex 7, over is 3, pos starts at
                    // 6, and the first MoveNext yields position 7. An oldIndex of 0 gives the
                    // whole slice; an oldIndex above count makes over negative, so MoveNext fails
                    // at once.
                    this.pos = count - over - 1;
                    // Current overwrites this as items are read, so after a full pass it holds
                    // count - 1, and the next pass yields that last point again.
                    dataSource.oldIndex = count;
                }
            }
            /// <summary>
            /// データを返却する
            /// </summary>
            public object Current
            {
                get
                {

                    if (dataSource.Sensor != null)
                    {
                        var monitor = dataSource.Sensor.MonitorData[dataSource.GetAbsoluteIndex((int)pos)];
                        // Times are measured from the slice's first record, not from the start of
                        // the whole list.
                        var startTime = dataSource.Sensor.MonitorData[dataSource.StartIndex].Time;
                        var elapsed = new TimeSpan(monitor.Time.Ticks - startTime.Ticks);

                        // Elapsed time is capped at Duration milliseconds, so later records stack
                        // at the right edge.
                        if (elapsed.TotalMilliseconds > dataSource.Duration)
                        {
                            elapsed = TimeSpan.FromMilliseconds(dataSource.Duration);

                        }
                        var p = new GraphPoint(elapsed, dataSource.GetValue(monitor));

                        dataSource.oldIndex = pos;

                        return p;
                    }
                    else
                    {
                        return new GraphPoint();
                    }
                }
            }
            /// <summary>
            /// 次の項目に移動
            /// </summary>
            /// <returns>次データの有無</returns>
            public bool MoveNext()
            {
                if (pos + 1 < count)
                {
                    ++pos;
                    return true;
                }

                return false;
            }
            /// <summary>
            /// リセットする。
            /// </summary>
            public void Reset()
            {
                // Only clears the shared oldIndex, so the next enumerator starts from the
                // beginning; this enumerator's position does not move.
                dataSource.oldIndex = 0;
            }
        }

        public DataSourceType Type { get; private set; }
        public int ID { get; set; }
        public Sensor Sensor { get; private set; }
        /// <summary>
        /// Slice position to resume from, shared by every enumerator of this source.
        /// </summary>
        public long oldIndex { get; set; }
        public int StartIndex { get; set; }
        public int EndIndex { get; set; }
        public double Duration { get; set; }

        /// <summary>
        /// Chosen once in the constructor from Type.
        /// </summary>
        private Func<MonitorData, double> GetValue;

        public PersistenceDataSource(int id, Sensor sensor, int startIndex, DataSourceType type)
        {
            this.ID = id;
            this.Sensor = sensor;
            this.StartIndex = startIndex;
            this.EndIndex = startIndex - 1;
            this.Type = type;
            if (this.Type == DataSourceType.Threshold)
                this.GetValue = GetLastThresholdValue;
            else
                this.GetValue = MonitorData.GetPhotolepsyValue;
        }

        private int GetAbsoluteIndex(int index)
        {
            return StartIndex + index;
        }

        /// <summary>
        /// Ignores its argument and returns the threshold of the latest record in the list, so
        /// every point of the threshold series has the same value. Returns 0 when there is no
        /// sensor or no record.
        /// </summary>
        private double GetLastThresholdValue(MonitorData data)
        {
            if (this.Sensor != null)
            {
                var last = Sensor.MonitorData.LastOrDefault();
                if (last != null)
                {
                    return last.Threshold;
                }
            }
            return 0;
        }

        public IEnumerator GetEnumerator() { return new DataSourceEnumerator(this); }

        public GraphPoint this[int index]
        {

            get
            {
                // Unlike Current, this returns the record's raw Time and its PhotolepsyPct
                // whatever the Type. An index past the end of MonitorData throws.
                if (Sensor.MonitorData.Count <= GetAbsoluteIndex(index))
                {
                    throw new Exception("Index over");
                }
                var data = Sensor.MonitorData[GetAbsoluteIndex(index)];
                return new GraphPoint(data.Time, data.PhotolepsyPct);
            }
        }

        /// <summary>
        /// Both ends are inclusive, so StartIndex 5 and EndIndex 9 give 5 points.
        /// </summary>
        public int Count { get { return EndIndex - StartIndex + 1; } }

        /// <summary>
        /// 配列を返却する
        /// </summary>
        /// <returns>ポイントの配列</returns>
        public IList<GraphPoint> ToArray()
        {
            // Built through the indexer, so the points carry raw times and photolepsy values.
            var lst = new List<GraphPoint>();
            for (int i = 0; i < Count; ++i)
            {
                lst.Add(this[i]);
            }
            return lst;
        }
    }
}
