/*
 * Two enumerations: the communication request kinds and the response codes.
 */
using SensorMonitorTool.Modules;
using System.Runtime.Serialization.Formatters.Binary;

namespace SensorMonitorTool.Models
{
    public enum CommunicationType
    {
        CommEnable = 0,
        GetVRmin,
        GetVRmax,
        GetBasePhotolepsy,
        GetPhotolepsy,
        GetVRValue
    }

    public enum ResponseType
    {
        OK = 0,
        Type60 = 0x60,
        /// <summary>
        /// Unknown is 0xF0, so CommFailed through TypeF4 take 0xF1 to 0xF4; ParseError is pinned at
        /// 0xFF.
        /// </summary>
        Unknown = 0xF0,
        CommFailed,
        OutOfRange,
        EEPROMError,
        TypeF4,
        ParseError = 0xFF,
    }      
}
