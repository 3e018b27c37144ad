namespace SensorMonitorTool.Modules
{
    /// <summary>
    /// Outcome of waiting for a reply on the link.
    /// </summary>
    public enum ReceiveEventType
    {
        Received,
        Timeout,
        InvalidDataReceived
    }
}
