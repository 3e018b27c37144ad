using System;

namespace SensorMonitorTool.Models
{
    public class MonitorData
    {
        /// <summary>
        /// 光過敏値の下限値
        /// </summary>
        const double PHOTOLEPSY_MIN = -10;
        /// <summary>
        /// 光過敏値の上限値
        /// </summary>
        const double PHOTOLEPSY_MAX = 100;

        /// <summary>
        /// 閾値の下限値
        /// </summary>
        const double THRESHOLD_MIN = -10;
        /// <summary>
        /// 閾値の上限値
        /// </summary>
        const double THRESHOLD_MAX = 30;

        /// <summary>
        /// VR表示値
        /// </summary>
        public double Photolepsy { get; set; }
        /// <summary>
        /// VR表示値(生値)
        /// </summary>
        public double VRValue { get; set; }
        /// <summary>
        /// 閾値
        /// </summary>
        public double Threshold { get; set; }
        /// <summary>
        /// グラフ表示値
        /// </summary>
        public double PhotolepsyPct { get; set; }
        /// <summary>
        /// 時刻情報(tickのみ使われています)
        /// StopWatch.Elapsed.TotalMillisec等は使われていいため、注意
        /// </summary>
        public TimeSpan Time { get; set; }


        /// <summary>
        /// コンストラクタ
        /// </summary>
        public MonitorData()
        {
        }

        /// <summary>
        /// 閾値・グラフ表示値を調整する
        /// XMLファイルに記録する前は、この処理は呼ぶべきではない
        /// </summary>
        public void Round()
        {
            // The threshold is clamped to THRESHOLD_MIN at the low end and THRESHOLD_MAX at the
            // high end.
            if (this.Threshold < THRESHOLD_MIN)
                Threshold = THRESHOLD_MIN;
            if (this.Threshold > THRESHOLD_MAX)
                Threshold = THRESHOLD_MAX;
            // Clamps the graph value to the range -10 to 100; for example 120 becomes 100.
            if (this.PhotolepsyPct < PHOTOLEPSY_MIN)
                this.PhotolepsyPct = PHOTOLEPSY_MIN;
            if (this.PhotolepsyPct > PHOTOLEPSY_MAX)
                this.PhotolepsyPct = PHOTOLEPSY_MAX;
        }

        /// <summary>
        /// 光過敏値を返却する
        /// </summary>
        public static double GetPhotolepsyValue(MonitorData data)
        {
            // Matches the Func<MonitorData, double> shape so it can be used as a value selector
            // for a data source.
            return data.PhotolepsyPct;
        }
        /// <summary>
        /// 閾値を返却する
        /// </summary>
        public static double GetThresholdValue(MonitorData data)
        {
            return data.Threshold;
        }
    }
}
