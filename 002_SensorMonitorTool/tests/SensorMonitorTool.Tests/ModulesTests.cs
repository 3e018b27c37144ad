using System;
using System.IO;
using SensorMonitorTool.Models;
using SensorMonitorTool.Modules;
using Xunit;

namespace SensorMonitorTool.Tests
{
    public class SerializeTests
    {
        [Fact]
        public void ObjectRoundTripsThroughXml()
        {
            var path = Path.GetTempFileName();
            try
            {
                var data = new MonitorData() { Photolepsy = 1234, VRValue = 567, Threshold = -5, PhotolepsyPct = 42.5 };
                Assert.True(Serialize.SerializeToXML(path, data, typeof(MonitorData), FileShare.None));

                var read = (MonitorData)Serialize.DeserializeFromXML(path, typeof(MonitorData), 0);
                Assert.Equal(1234, read.Photolepsy);
                Assert.Equal(567, read.VRValue);
                Assert.Equal(-5, read.Threshold);
                Assert.Equal(42.5, read.PhotolepsyPct);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void MissingFileGivesNull()
        {
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xml");
            Assert.Null(Serialize.DeserializeFromXML(path, typeof(MonitorData), 0));
        }
    }

    public class SerialCommTests
    {
        [Fact]
        public void PortThatDoesNotExistDoesNotOpen()
        {
            var comm = new SerialComm() { PortName = "COM250" };
            Assert.False(comm.PortOpen());
            Assert.False(comm.IsComOpen());
        }
    }

    /// <summary>
    /// Against the stand-in of the master's IOLUSBIF20.DLL (stubs/IOLUSBIF20.c).
    /// </summary>
    public class IOLinkUSBIFTests
    {
        [Fact]
        public void MasterIsFoundSwitchedToTransparentModeAndReleased()
        {
            var iolink = new IOLinkUSBIF();
            Assert.True(iolink.Initialize());
            Assert.True(iolink.SetTransparentMode());

            iolink.Terminate();
            // A released master refuses the switch.
            Assert.False(iolink.SetTransparentMode());
        }
    }
}
