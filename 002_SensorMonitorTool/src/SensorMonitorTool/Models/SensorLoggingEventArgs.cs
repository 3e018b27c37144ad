using System;
using System.Collections.Generic;

namespace SensorMonitorTool.Models
{
    public class SensorLoggingEventArgs : System.EventArgs
    {
        /// <summary>
        /// Index of the first entry in Data within the sensor's full record.
        /// </summary>
        public int Index { get; set; }

        public List<MonitorData> Data { get; set; }
    }
}
