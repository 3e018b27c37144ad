/*
 * Tests three model classes. MonitorData.Round clamps values into fixed ranges, and
 * LoggingDataSource thins long recordings while keeping their peaks. Sensor works out a stability
 * value from samples placed straight into its private reply list, and it reports that value
 * through PropertyChanged.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using SensorMonitorTool.Models;
using Xunit;

namespace SensorMonitorTool.Tests
{
    public class MonitorDataTests
    {
        [Fact]
        public void RoundClampsThresholdAndGraphValue()
        {
            // Above the range, Threshold is cut to 30 and PhotolepsyPct to 100.
            var high = new MonitorData() { Threshold = 31, PhotolepsyPct = 120 };
            high.Round();
            Assert.Equal(30, high.Threshold);
            Assert.Equal(100, high.PhotolepsyPct);

            // Below the range, both values are raised to -10, so they share a floor but not a
            // ceiling.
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
            // 1000 steps of three samples, each kept as two points, give the 2000 asserted; the
            // lone 90 at sample 1501 is its step's maximum, so it survives.
            var source = new LoggingDataSource(0, data, 3000);

            Assert.Equal(2000, source.Count);
            Assert.Equal(90, source.ToArray().Max(p => p.Value));
        }
    }

    public class SensorTests
    {
        [Fact]
        public void StabilityOfAWindowBelowTheAxisCountsItsSpread()
        {
            // The settings' constructor needs WPF's colours; the sensor reads none of them here.
            ApplicationSetting.Object = (ApplicationSetting)FormatterServices.GetUninitializedObject(typeof(ApplicationSetting));
            var sensor = new Sensor() { IsConnected = true, VRMin = 100, VRMax = 1400, BasePhotolepsy = 1000 };
            try
            {
                var stability = new ManualResetEvent(false);
                // The handler is attached before PersistenceStart, so no change of StabilityValue
                // is missed, and the test waits on the event instead of polling.
                sensor.PropertyChanged += (s, e) => { if (e.PropertyName == "StabilityValue") stability.Set(); };
                sensor.PersistenceStart(100);

                // VR value 200 is the axis (threshold 0); light levels 1040, 1050 and 1060 give
                // graph values -4, -5 and -6: a spread of 2 on a mean of -5.
                var replies = new[] { 1040, 1050, 1060 }.Select((level, i) => new MonitorData() { Time = TimeSpan.FromMilliseconds(50 * i), VRValue = 200, Photolepsy = level });
                // The private list is reached by reflection and filled while holding the lock on
                // its SyncRoot.
                var commData = (List<MonitorData>)typeof(Sensor).GetField("commData", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(sensor);
                lock (((ICollection)commData).SyncRoot)
                {
                    commData.AddRange(replies);
                }

                Assert.True(stability.WaitOne(5000));
                Assert.Equal(60, sensor.StabilityValue, 6);
            }
            finally
            {
                // This sits in finally, so the sensor is disposed even when the wait or an assert
                // fails.
                sensor.Dispose();
            }
        }
    }
}
