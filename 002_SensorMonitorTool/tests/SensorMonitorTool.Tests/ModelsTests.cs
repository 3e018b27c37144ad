using System;
using System.Linq;
using SensorMonitorTool.Models;
using Xunit;

namespace SensorMonitorTool.Tests
{
    public class MonitorDataTests
    {
        [Fact]
        public void RoundClampsThresholdAndGraphValue()
        {
            var high = new MonitorData() { Threshold = 31, PhotolepsyPct = 120 };
            high.Round();
            Assert.Equal(30, high.Threshold);
            Assert.Equal(100, high.PhotolepsyPct);

            var low = new MonitorData() { Threshold = -11, PhotolepsyPct = -15 };
            low.Round();
            Assert.Equal(-10, low.Threshold);
            Assert.Equal(-10, low.PhotolepsyPct);
        }
    }

    public class LoggingDataSourceTests
    {
        [Fact]
        public void LongRecordingIsThinnedKeepingEachStepsPeak()
        {
            // 3000 samples give steps of three; each step keeps its minimum and its maximum.
            var data = Enumerable.Range(0, 3000).Select(i => new MonitorData() { Time = TimeSpan.FromMilliseconds(i), PhotolepsyPct = i == 1501 ? 90 : 0 }).ToList();
            var source = new LoggingDataSource(0, data, 3000);

            Assert.Equal(2000, source.Count);
            Assert.Equal(90, source.ToArray().Max(p => p.Value));
        }
    }
}
