using SensorMonitorTool.Models;

namespace SensorMonitorTool.Modules
{
    /// <summary>
    /// Byte order of multi-byte values: Big 0, Little 1.
    /// </summary>
    public enum EndianKind
    {
        Big = 0,
        Little = 1
    }
}
