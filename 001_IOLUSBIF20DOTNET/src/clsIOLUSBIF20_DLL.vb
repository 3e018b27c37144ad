''' <summary>
''' Declares the native entry points of IOLUSBIF20.DLL and the structures they exchange, laid out
''' field by field to match native memory. IOL_Create turns a device string into an Integer, and
''' most other calls take that Integer as Handle until IOL_Destroy receives it. IOL_GetDLLInfo and
''' IOL_GetUSBDevices take no handle. Structures go ByRef, so the library can fill them in place.
''' Field order sets the native layout, and each array is Nothing in a new structure, so callers
''' must allocate it at its SizeConst length before a call.
''' </summary>
Friend Class clsIOLUSBIF20_DLL

    Structure TDeviceIdentification
        ''' <summary>
        ''' One flat buffer of 64 * 31 = 1984 bytes; IOL_GetUSBDevices writes device entries into it
        ''' rather than into a managed array of records.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=64 * 31)> Public Entries() As Byte
    End Structure

    Structure TDllInfo
        ''' <summary>
        ''' With no CharSet given, the structure marshals each Char as one byte, so these three
        ''' fields span 20 + 20 + 20 = 60 bytes.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=20)> Public Build() As Char
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=20)> Public Datum() As Char
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=20)> Public Version() As Char
    End Structure

    ''' <summary>
    ''' Sequential layout: three UInt16 take offsets 0-5 and five bytes take 6-10, then padding to
    ''' 2-byte alignment gives a native size of 12 bytes.
    ''' </summary>
    Structure TEvent
        Public Number As UInt16
        Public Port As UInt16
        Public EventCode As UInt16
        Public Instance As Byte
        Public Mode As Byte
        Public Type As Byte
        Public PDValid As Byte
        Public LocalGenerated As Byte
    End Structure

    Structure TInfoEx
        ''' <summary>
        ''' All fields are bytes, so no padding arises: 10 + 16 + 3 = 29 bytes in total.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=10)> Public COM() As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)> Public DirectParameterPage() As Byte
        Public ActualMode As Byte
        Public SensorStatus As Byte
        Public CurrentBaudrate As Byte
    End Structure

    Structure TMasterInfo
        ''' <summary>
        ''' 13 one-byte characters followed by six bytes gives a 19-byte structure.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=13)> Public Version() As Char
        Public Major As Byte
        Public Minor As Byte
        Public Build As Byte
        Public MajorRevisionIOLStack As Byte
        Public MinorRevisionIOLStack As Byte
        Public BuildRevisionIOLStack As Byte
    End Structure

    Structure TParameter
        ''' <summary>
        ''' Result comes first, so Index lands at offset 256, SubIndex at 258, Length at 259,
        ''' ErrorCode at 260 and AdditionalCode at 261, for 262 bytes. IOL_ReadReq and IOL_WriteReq
        ''' both use this one type.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=256)> Public Result() As Byte
        Public Index As UInt16
        Public SubIndex As Byte
        Public Length As Byte
        Public ErrorCode As Byte
        Public AdditionalCode As Byte
    End Structure

    Structure TPortConfiguration
        Public PortModeDetails As Byte
        Public TargetMode As Byte
        Public CRID As Byte
        Public DSConfigure As Byte
        Public Synchronisation As Byte
        ''' <summary>
        ''' Byte-only fields make the offsets a plain running sum, giving 31 bytes in all;
        ''' reordering any field shifts every later one.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=2)> Public FunctionID() As Byte
        Public InspectionLevel As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=2)> Public VendorID() As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=3)> Public DeviceID() As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)> Public SerialNumber() As Byte
        Public InputLength As Byte
        Public OutputLength As Byte
    End Structure

    Structure TProcessData
        ''' <summary>
        ''' A fixed 32-byte buffer; the Length arguments of the process data calls travel beside it
        ''' rather than inside it.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=32)> Public ProcessData() As Byte
    End Structure

    Structure TTransparentParameter
        ''' <summary>
        ''' Eleven UInt32 fields take 44 bytes, then the two patterns add 16 and 32 for 92 bytes.
        ''' Each pattern's used part travels in its own length field.
        ''' </summary>
        Public TPowerDown1 As UInt32
        Public TRecover1 As UInt32
        Public InitiateWakeup As UInt32
        Public TWakeup As UInt32
        Public TransmissionFlags As UInt32
        Public Baudrate As UInt32
        Public StartPatternLength As UInt32
        Public TMinWait As UInt32
        Public TWaitReturn As UInt32
        Public ReturnPatternLength As UInt32
        Public TPowerDown2 As UInt32
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)> Public StartPattern() As Byte
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=32)> Public ReturnPattern() As Byte
    End Structure

    ''' <summary>
    ''' A Declare with no Ansi or Unicode keyword marshals this String as ANSI text.
    ''' </summary>
    Declare Function IOL_Create Lib "IOLUSBIF20.DLL" (ByVal Device As String) As Integer
    Declare Function IOL_Destroy Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer) As Integer
    Declare Function IOL_SetPortConfig Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByRef pPortConfig As TPortConfiguration) As Integer
    ''' <summary>
    ''' A Boolean parameter marshals by default as a 4-byte Win32 BOOL.
    ''' </summary>
    Declare Function IOL_GetModeEx Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByRef pInfo As TInfoEx, ByVal OnlyStatus As Boolean) As Integer
    Declare Function IOL_SetCommand Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByVal Command As UInteger) As Integer
    Declare Function IOL_GetMasterInfo Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef pMasterInfo As TMasterInfo) As Integer
    Declare Function IOL_GetDLLInfo Lib "IOLUSBIF20.DLL" (ByRef DllInfo As TDllInfo) As Integer
    ''' <summary>
    ''' Length and Status are ByRef, so the library reports back through them as well as through the
    ''' return value.
    ''' </summary>
    Declare Function IOL_ReadOutputs Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByRef pData As TProcessData, ByRef Length As UInteger, ByRef Status As UInteger) As Integer
    Declare Function IOL_ReadInputs Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByRef pData As TProcessData, ByRef Length As UInteger, ByRef Status As UInteger) As Integer
    Declare Function IOL_WriteOutputs Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByRef pData As TProcessData, ByVal Length As UInteger) As Integer
    ''' <summary>
    ''' Sends pDataOut with LengthOut and receives into pDataIn within one call; LengthIn and Status
    ''' come back by reference.
    ''' </summary>
    Declare Function IOL_TransferProcessData Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByRef pDataOut As TProcessData, ByVal LengthOut As UInteger, ByRef pDataIn As TProcessData, ByRef LengthIn As UInteger, ByRef Status As UInteger) As Integer
    ''' <summary>
    ''' pSampleTimeMs is ByRef, so the library can write a value back into the caller's variable.
    ''' </summary>
    Declare Function IOL_StartDataLogging Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByVal pFileName As String, ByRef pSampleTimeMs As UInteger) As Integer
    Declare Function IOL_StopDataLogging Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer) As Integer
    Declare Function IOL_ReadReq Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByRef pParameter As TParameter) As Integer
    Declare Function IOL_WriteReq Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByRef pParameter As TParameter) As Integer
    Declare Function IOL_ReadEvent Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef pEvent As TEvent, ByRef Status As UInteger) As Integer
    ''' <summary>
    ''' The whole list is one structure passed by reference, so MaxNumberOfEntries is the only size
    ''' information the library gets.
    ''' </summary>
    Declare Function IOL_GetUSBDevices Lib "IOLUSBIF20.DLL" (ByRef pDeviceList As TDeviceIdentification, ByVal MaxNumberOfEntries As Integer) As Integer
    Declare Function IOL_DS_Command Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal Port As UInteger, ByVal DSCommand As UInteger) As Integer
    Declare Function IOL_SetCPU_Pin Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByVal PinNo As UInteger, ByVal Value As UInteger) As Integer
    Declare Function IOL_SetTransparentMode Lib "IOLUSBIF20.DLL" (ByVal Handle As Integer, ByRef pParameter As TTransparentParameter) As Integer
End Class
