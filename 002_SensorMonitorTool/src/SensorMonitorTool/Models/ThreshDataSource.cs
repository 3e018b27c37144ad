/*
 * Supplies a constant threshold as a two-point horizontal segment for the graph. Both points carry
 * Value; the first sits at the graph's current startTime and the second Duration milliseconds
 * later, so the segment moves with the graph's time window. Points are computed on each access,
 * not stored. The enumerator uses oldIndex so that it yields only the points not handed out since
 * the previous enumeration.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using GraphControlTool.GraphControl;

namespace SensorMonitorTool.Models
{
    public class ThreshDataSource : IGraphDataSource
    {

        #region Public メンバー

        public double Value { get; set; }

        public long oldIndex { get; set; }

        public double Duration { get; set; }

        public GraphControlTool.GraphControl.GraphControl Graph { get; set; }
        #endregion

        #region コンストラクター
        public ThreshDataSource(double value,double duration,GraphControlTool.GraphControl.GraphControl graph)
        {
            this.Value = value;
            this.Duration = duration;
            this.Graph = graph;

        }
        #endregion

        #region  IGraphDataSource メンバ

        public IEnumerator GetEnumerator()
        {
            return new DataSourceEnumerator(this);
        }

        /// <summary>
        /// Fixed at two points, the start and end of the segment. Count and ToArray both depend on
        /// it.
        /// </summary>
        private int count = 2;

        /// <summary>
        /// Throws for index 2 or more. For example, startTime 10 s with Duration 5000 gives (10 s,
        /// Value) at index 0 and (15 s, Value) at index 1.
        /// </summary>
        public GraphPoint this[int index]
        {
            get
            {
                if (this.count <= index)
                {
                    throw new Exception("Index over");
                }

                var time = this.Graph.startTime.TotalMilliseconds;

                if (index > 0)
                {
                    time += Duration;
                }
                return new GraphPoint(TimeSpan.FromMilliseconds(time), this.Value);
                
            }
        }

        public int Count
        {
            get
            {
                return count;
            }
        }

        /// <summary>
        /// データをコレクションで返却する
        /// </summary>
        /// <returns></returns>
        public IList<GraphPoint> ToArray()
        {
            var returnValue = new List<GraphPoint>();
            for (int i = 0; i < Count; i++)
            {
                returnValue.Add(this[i]);
            }
            return returnValue;
        }

        #endregion


        #region 列挙子

        private class DataSourceEnumerator : IEnumerator
        {

            private ThreshDataSource dataSource;
            private long count;
            private long pos = -1;

            /// <summary>
            /// Starts after the points already delivered: gap = count - oldIndex, clamped to count,
            /// and pos = count - gap - 1. With oldIndex 0, gap is 2 and pos is -1, so both points
            /// are yielded. With oldIndex 1, gap is 1 and pos is 0, so only the second point is
            /// yielded. With oldIndex 2, nothing is yielded. oldIndex is then set to count, and
            /// reading Current lowers it to the position read.
            /// </summary>
            public DataSourceEnumerator(ThreshDataSource dataSource)
            {
                this.dataSource = dataSource;
                this.count = dataSource.count;

                var gap = count - this.dataSource.oldIndex;

                if (gap > count)
                {
                    gap = count;
                }
                pos = count - gap - 1;

                this.dataSource.oldIndex = count;
            }


            public object Current
            {
                get
                {

                    if (this.dataSource.count > pos)
                    {
                        try
                        {
                            var myTime = dataSource.Graph.startTime;

                            if (pos > 0)
                            {
                                // Offset by the source's Duration (ms), as in the indexer.
                                myTime = myTime + TimeSpan.FromMilliseconds(dataSource.Duration);
                            }

                            var returnValue = new GraphPoint(myTime,
                                                             dataSource.Value);



                            // Records the last position read so the next enumerator resumes after
                            // it. Reading Current at pos 1 leaves oldIndex at 1.
                            this.dataSource.oldIndex = pos;

                            return returnValue;
                        }
                        catch (Exception e)
                        {
                            Trace.WriteLine(String.Format("{0} {1}", e.Message, e.StackTrace));
                        }
                    }

                    // Past the end, or after an exception that was traced, a default GraphPoint is
                    // returned instead of throwing.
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

            /// <summary>
            /// Clears only oldIndex, which affects enumerators created later. This enumerator's pos
            /// stays unchanged.
            /// </summary>
            public void Reset()
            {
                this.dataSource.oldIndex = 0;

            }

      
        }
        #endregion
    }
}
