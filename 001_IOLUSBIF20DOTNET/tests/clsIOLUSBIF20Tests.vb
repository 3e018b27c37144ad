Imports Xunit

''' <summary>
''' The wrapper against the stand-in of the master's IOLUSBIF20.DLL (stubs/IOLUSBIF20.c).
''' </summary>
Public Class clsIOLUSBIF20Tests

    <Fact>
    Public Sub MasterIsListedOpenedSetToTransparentModeAndClosed()
        Dim masters = New clsIOLUSBIF20().GetUSBMaster()
        Assert.Equal(1, masters.Length)
        Dim master = masters(0)

        Assert.Equal(clsIOLUSBIF20.eError.IOL_SUCCESS, master.IOL_Create())
        master.Transparent.StartPatternLength = 16
        master.Transparent.ReturnPatternLength = 32
        Assert.Equal(clsIOLUSBIF20.eError.IOL_SUCCESS, master.Transparent.Activate())
        Assert.Equal(clsIOLUSBIF20.eError.IOL_SUCCESS, master.IOL_Destroy())

        ' A closed master has no handle, so the mode can't be set any more.
        Assert.Equal(clsIOLUSBIF20.eError.IOL_INVALID_HANDLE, master.Transparent.Activate())
    End Sub

    <Fact>
    Public Sub OverLongStartPatternIsRefused()
        Dim master = New clsIOLUSBIF20().GetUSBMaster()(0)
        Assert.Equal(clsIOLUSBIF20.eError.IOL_SUCCESS, master.IOL_Create())
        master.Transparent.StartPatternLength = 17
        Assert.Equal(clsIOLUSBIF20.eError.IOL_INVALID_PARAMETER, master.Transparent.Activate())
        master.IOL_Destroy()
    End Sub
End Class
