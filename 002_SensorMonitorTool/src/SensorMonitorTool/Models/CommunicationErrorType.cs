/*
 * Communication failure categories; None is zero, so a default-initialized value reads as None.
 */
using System.Windows;
using SensorMonitorTool.Modules;

namespace SensorMonitorTool.Models
{
    public enum CommunicationErrorType
    {
        None = 0,
        Timeout,
        CheckSumError,
        ResponseError,
        InvalidData,
        Unknown
    }
}
