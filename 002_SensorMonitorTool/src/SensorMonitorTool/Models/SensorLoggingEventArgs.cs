using System;
using System.Collections.Generic;

namespace SensorMonitorTool.Models
{
    public class SensorLoggingEventArgs : System.EventArgs
    {
        /// <summary>
        /// The log buffer that held the recording, 0 to Sensor.LOGGING_BUFFER_COUNT - 1.
        /// </summary>
        public int Index { get; set; }

        public List<MonitorData> Data { get; set; }
    }
}
