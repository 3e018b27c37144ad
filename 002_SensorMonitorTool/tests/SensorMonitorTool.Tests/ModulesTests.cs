/*
 * Tests the helper modules one at a time. Serialize writes and reads XML and binary files in the
 * temp folder, and SerialComm opens ports and forwards data events. DebugLogger keeps its logging
 * thread alive, and IOLinkUSBIF opens a USB master, switches it to transparent mode and releases
 * it. Some tests reach private members by reflection. Each test that makes a file or folder
 * removes it in finally.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Threading;
using IOLUSBIF20_DOTNET;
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
            // GetTempFileName creates an empty file, which the serializer then overwrites; finally
            // deletes it whatever the outcome.
            var path = Path.GetTempFileName();
            try
            {
                var data = new MonitorData() { Photolepsy = 1234, VRValue = 567, Threshold = -5, PhotolepsyPct = 42.5 };
                // Threshold is negative and PhotolepsyPct is fractional, so both the sign and the
                // decimals must survive the XML text.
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
        public void BinaryFileBuildsOnlyTheTypeAskedFor()
        {
            var path = Path.GetTempFileName();
            try
            {
                Assert.True(Serialize.SerializeToBinary(path, new List<string>() { "a", "b" }, typeof(List<string>), FileShare.None));
                // The same call with the matching type gives back the list, so the null below
                // comes from the type check and not from an unreadable file.
                Assert.Equal(new[] { "a", "b" }, (List<string>)Serialize.DeserializeFromBinary(path, typeof(List<string>), 0));
                // The file holds a List<string>, which a caller asking for a Version must not get.
                Assert.Null(Serialize.DeserializeFromBinary(path, typeof(Version), 0));
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void MissingFileGivesNull()
        {
            // A fresh GUID names a file that no earlier run has made, and reading it gives null
            // instead of an exception.
            var path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xml");
            Assert.Null(Serialize.DeserializeFromXML(path, typeof(MonitorData), 0));
        }
    }

    public class SerialCommTests
    {
        [Fact]
        public void PortThatDoesNotExistDoesNotOpen()
        {
            // COM250 is taken as a port the machine lacks, so both PortOpen and IsComOpen report
            // false.
            var comm = new SerialComm() { PortName = "COM250" };
            Assert.False(comm.PortOpen());
            Assert.False(comm.IsComOpen());
        }

        [Fact]
        public void DataEventAfterThePortClosedIsDropped()
        {
            // SerialPort raises its data event on a worker thread, which can run after Disconnect.
            var comm = new SerialComm();
            var forwarded = false;
            comm.DataReceived += (s, e) => forwarded = true;
            comm.PortClose();
            // Calls the private handler directly, with a null sender and null arguments, as the
            // port's event would after PortClose; nothing may reach DataReceived.
            typeof(SerialComm).GetMethod("com_DataReceived", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(comm, new object[] { null, null });
            Assert.False(forwarded);
        }
    }

    public class DebugLoggerTests
    {
        [Fact]
        public void EntriesForAMissingLogFolderKeepTheLoggerRunning()
        {
            // Without SetLogLevel the log folder is never made. An exception left unhandled would
            // end the logging thread at the first entry, and with it a program.
            var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")));
            try
            {
                var logger = new DebugLogger() { LoggingRootPath = Path.Combine(dir.FullName, "missing") };
                // The entry is written before LoggingStart, to a folder that is never made.
                logger.WriteLog(DebugLogger.LogLevel.NONE, "test", "entry");
                logger.LoggingStart();
                var thread = (Thread)typeof(DebugLogger).GetField("_threadLogLoop", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(logger);
                // Join timing out after one second means the logging thread is still running and
                // was not ended by the failed write.
                Assert.False(thread.Join(1000));
                logger.LoggingStop();
            }
            finally
            {
                dir.Delete(true);
            }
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

        [Fact]
        public void InitializeAfterAFailedOneOpensTheMaster()
        {
            // The master is held elsewhere, so the first Initialize can't open it.
            var other = new clsIOLUSBIF20().GetUSBMaster()[0];
            // A second driver object opens the first master itself, so IOLinkUSBIF finds it held
            // and Initialize fails.
            Assert.Equal(clsIOLUSBIF20.eError.IOL_SUCCESS, other.IOL_Create());
            var iolink = new IOLinkUSBIF();
            Assert.False(iolink.Initialize());
            // Releasing the master lets the same IOLinkUSBIF instance try again, and the second
            // Initialize must not be blocked by anything left from the failed one.
            other.IOL_Destroy();

            Assert.True(iolink.Initialize());
            Assert.True(iolink.SetTransparentMode());
            iolink.Terminate();
        }
    }
}
