/*
 * Names three append states, Normal, Previous and Exit, for graph points.
 */
using System.Runtime.Serialization.Formatters.Binary;
using SensorMonitorTool.Models;

namespace GraphControlTool.GraphControl
{
    enum GraphPointAppendStatus
    {
        Normal,
        Previous,
        Exit
    }
}
