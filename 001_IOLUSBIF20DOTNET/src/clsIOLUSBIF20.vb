''' <summary>
''' The wrapper that the program calls: it lists the IO-Link USB masters and drives one of them
''' through the native functions that clsIOLUSBIF20_DLL declares.
''' </summary>
Public Class clsIOLUSBIF20

    ''' <summary>
    ''' The list of devices holds this many entries at the most, each of this many bytes.
    ''' </summary>
    Private Const MaxNumberOfEntries As Integer = 31
    Private Const EntrySize As Integer = 64

    ''' <summary>
    ''' The native functions return IOL_SUCCESS (0) or one of the failures below.
    ''' </summary>
    Public Enum eError
        IOL_SUCCESS = 0
        IOL_INVALID_HANDLE = 1
        IOL_INVALID_PARAMETER = 2
    End Enum

    ''' <summary>
    ''' One master for each device found; none found gives an empty array.
    ''' </summary>
    Public Function GetUSBMaster() As clsUSBIOLMaster()
        Dim deviceList As New clsIOLUSBIF20_DLL.TDeviceIdentification
        deviceList.Entries = New Byte(MaxNumberOfEntries * EntrySize - 1) {}
        Dim count As Integer = Math.Min(clsIOLUSBIF20_DLL.IOL_GetUSBDevices(deviceList, MaxNumberOfEntries), MaxNumberOfEntries)
        Dim masters As New List(Of clsUSBIOLMaster)
        For i As Integer = 0 To count - 1
            ' Each entry starts with the device name, NUL-terminated ANSI text.
            Dim entry As String = System.Text.Encoding.Default.GetString(deviceList.Entries, i * EntrySize, EntrySize)
            masters.Add(New clsUSBIOLMaster(entry.Split(ChrW(0))(0)))
        Next
        Return masters.ToArray()
    End Function

    ''' <summary>
    ''' One master, opened by its device name. Handle is 0 while it is not open.
    ''' </summary>
    Public Class clsUSBIOLMaster
        Private ReadOnly DeviceName As String
        Private Handle As Integer

        ''' <summary>
        ''' The transparent-mode settings that Activate hands to the master.
        ''' </summary>
        Public ReadOnly Transparent As clsTransparent

        Friend Sub New(deviceName As String)
            Me.DeviceName = deviceName
            Transparent = New clsTransparent(Me)
        End Sub

        Public Function IOL_Create() As eError
            Handle = clsIOLUSBIF20_DLL.IOL_Create(DeviceName)
            If Handle = 0 Then
                Return eError.IOL_INVALID_HANDLE
            End If
            Return eError.IOL_SUCCESS
        End Function

        Public Function IOL_Destroy() As eError
            Dim result As Integer = clsIOLUSBIF20_DLL.IOL_Destroy(Handle)
            Handle = 0
            Return CType(result, eError)
        End Function

        ''' <summary>
        ''' The fields of TTransparentParameter; each pattern length must not exceed its array.
        ''' </summary>
        Public Class clsTransparent
            Private ReadOnly Master As clsUSBIOLMaster

            Public TPowerDown1 As UInteger
            Public TRecover1 As UInteger
            Public InitiateWakeup As UInteger
            Public TWakeup As UInteger
            Public TransmissionFlags As UInteger
            Public Baudrate As UInteger
            Public StartPatternLength As UInteger
            Public TMinWait As UInteger
            Public TWaitReturn As UInteger
            Public ReturnPatternLength As UInteger
            Public TPowerDown2 As UInteger
            Public StartPattern(15) As Byte
            Public ReturnPattern(31) As Byte

            Friend Sub New(master As clsUSBIOLMaster)
                Me.Master = master
            End Sub

            Public Function Activate() As eError
                Dim parameter As New clsIOLUSBIF20_DLL.TTransparentParameter With {
                    .TPowerDown1 = TPowerDown1,
                    .TRecover1 = TRecover1,
                    .InitiateWakeup = InitiateWakeup,
                    .TWakeup = TWakeup,
                    .TransmissionFlags = TransmissionFlags,
                    .Baudrate = Baudrate,
                    .StartPatternLength = StartPatternLength,
                    .TMinWait = TMinWait,
                    .TWaitReturn = TWaitReturn,
                    .ReturnPatternLength = ReturnPatternLength,
                    .TPowerDown2 = TPowerDown2,
                    .StartPattern = StartPattern,
                    .ReturnPattern = ReturnPattern
                }
                Return CType(clsIOLUSBIF20_DLL.IOL_SetTransparentMode(Master.Handle, parameter), eError)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' The native library's build, date and version, read when it is constructed.
    ''' </summary>
    Public Class clsDllInfo
        Public ReadOnly Build As String
        Public ReadOnly Datum As String
        Public ReadOnly Version As String

        Public Sub New()
            Dim info As New clsIOLUSBIF20_DLL.TDllInfo
            clsIOLUSBIF20_DLL.IOL_GetDLLInfo(info)
            Build = New String(info.Build).Split(ChrW(0))(0)
            Datum = New String(info.Datum).Split(ChrW(0))(0)
            Version = New String(info.Version).Split(ChrW(0))(0)
        End Sub
    End Class
End Class
