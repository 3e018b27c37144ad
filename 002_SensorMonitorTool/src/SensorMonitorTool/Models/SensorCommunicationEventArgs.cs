/*
 * Event data pairing a communication type and error kind with one MonitorData record and its
 * index.
 */
using System;

namespace SensorMonitorTool.Models
{
    public class SensorCommunicationEventArgs : System.EventArgs
    {
        public CommunicationType Type { get; set; }
        public CommunicationErrorType Error { get; set; }
        public MonitorData Data { get; set; }
        public int DataIndex { get; set; }
    }
}
