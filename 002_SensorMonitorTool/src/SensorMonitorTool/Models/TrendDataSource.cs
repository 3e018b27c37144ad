/*
 * Presents a sensor's MonitorData list as graph points. Enumeration is incremental: each new
 * enumerator starts from the shared oldIndex, so a foreach yields only records from that point on,
 * while the indexer, Count and ToArray cover the whole list. The value given to enumerated points
 * depends on Type and is chosen once in the constructor; the indexer always uses PhotolepsyPct.
 */
using GraphControlTool.GraphControl;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace SensorMonitorTool.Models
{
    public enum DataSourceType
    {
        Photolepsy = 0,
        Threshold = 1
    }

    public class TrendDataSource : IGraphDataSource
    {
        /// <summary>
        /// Walks MonitorData from the record after pos up to the count captured at construction.
        /// </summary>
        private sealed class DataSourceEnumerator : IEnumerator
        {
            private TrendDataSource trendDataSource;
            private long count;
            private long pos = -1;

            public DataSourceEnumerator(TrendDataSource trendDataSource)
            {
                this.trendDataSource = trendDataSource;
                // With no sensor or no records, count stays 0 and pos stays -1, so MoveNext
                // returns false at once and oldIndex is left unchanged.
                if (trendDataSource.Sensor == null) return;
                if (trendDataSource.Sensor.MonitorData.Count <= 0) return;

                count = trendDataSource.Sensor.MonitorData.Count;
                long countDelta = count - this.trendDataSource.oldIndex;
                if (countDelta > count)
                {
                    countDelta = count;
                }

                // Example: count 10 and oldIndex 7 give countDelta 3 and pos 6, so MoveNext yields
                // indices 7, 8 and 9; with oldIndex 0, pos is -1 and all ten records are yielded.
                pos = count - countDelta - 1;
                this.trendDataSource.oldIndex = count;
            }

            public object Current
            {
                get
                {
                    if (trendDataSource.Sensor == null) return new GraphPoint();
                    var data = trendDataSource.Sensor.MonitorData[(int)pos];

                    var retVal = new GraphPoint(data.Time, trendDataSource.GetValue(data));
                    // Reading Current overwrites oldIndex with pos, so after reading index 9 the
                    // next enumerator over ten records starts at index 9 again.
                    trendDataSource.oldIndex = pos;

                    return retVal;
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
                // Only the shared oldIndex is cleared; this enumerator's pos is untouched, and the
                // next enumerator created starts from the first record.
                trendDataSource.oldIndex = 0;
            }
        }
        /// <summary>
        /// Maps a record to the plotted value; set in the constructor according to Type.
        /// </summary>
        private Func<MonitorData, double> GetValue;

        public DataSourceType Type
        {
            get;
            private set;
        }

        public int ID
        {
            get;
            set;
        }

        public Sensor Sensor
        {
            get;
            private set;
        }

        public long oldIndex
        {
            get;
            set;
        }

        public TrendDataSource(int id, Sensor sensor, DataSourceType type)
        {
            ID = id;
            Sensor = sensor;
            Type = type;
            if (Type == DataSourceType.Threshold)
            {
                GetValue = GetLastThresholdValue;
            }
            else
            {
                GetValue = MonitorData.GetPhotolepsyValue;
            }
        }

        private double GetLastThresholdValue(MonitorData data)
        {
            // Uses the newest record whatever record is passed in, so every point gets the same
            // threshold; returns 0 without a sensor or records.
            if (Sensor != null)
            {
                var monitor = Sensor.MonitorData.LastOrDefault();
                if (monitor != null)
                {
                    return monitor.Threshold;
                }
            }
            return 0d;
        }

        public IEnumerator GetEnumerator()
        {
            return new DataSourceEnumerator(this);
        }

        public GraphPoint this[int index]
        {
            get
            {
                // Indexes at or past Count throw.
                if (Sensor.MonitorData.Count <= index)
                    throw new Exception("Index over");
                var data = Sensor.MonitorData[index];
                return new GraphPoint(data.Time, data.PhotolepsyPct);
            }
        }

        public int Count
        {
            get { return Sensor.MonitorData.Count; }
        }

        public IList<GraphPoint> ToArray()
        {
            var result = new List<GraphPoint>();
            for (int i = 0; i < Count; i++)
            {
                result.Add(this[i]);
            }
            return result;
        }
    }

}
