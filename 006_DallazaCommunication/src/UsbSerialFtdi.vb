''' <summary>
''' Finds USB-serial devices through the native FTD2XX library and reports the COM port name each
''' one is mapped to. GetNumDevices asks the library for a device count; GetComPorts walks the
''' indexes from 0 to that count minus one, reads each device's serial number into a 64-byte buffer,
''' opens the device by that serial number, asks for its COM number and adds "COM" plus that number
''' to the list before closing the handle. A device whose listing fails, whose handle is not
''' positive, whose COM query fails or whose call throws is skipped silently. The list can therefore
''' be shorter than the count, and it is empty when no device is reported.
''' </summary>
Public Class UsbSerialFtdi
    Public Enum USB_DEVICE_STATE As Int32
        NOT_CONNECTED = 0
        CONNNECTED_NOT_USED = 1
        CONNECTED_USED = 2
    End Enum


    Private Const FT_OK As Int32 = 0
    Private Const FT_INVALID_HANDLE As Int32 = 1
    Private Const FT_DEVICE_NOT_FOUND As Int32 = 2
    Private Const FT_DEVICE_NOT_OPENED As Int32 = 3
    Private Const FT_IO_ERROR As Int32 = 4
    Private Const FT_INSUFFICIENT_RESOURCES As Int32 = 5
    Private Const FT_INVALID_PARAMETER As Int32 = 6
    Private Const FT_INVALID_BAUD_RATE As Int32 = 7

    Private Const FT_LIST_BY_NUMBER_ONLY As Int32 = &H80000000
    Private Const FT_LIST_BY_INDEX As Int32 = &H40000000
    Private Const FT_LIST_ALL As Int32 = &H20000000
    Private Const FT_OPEN_BY_SERIAL_NUMBER As Int32 = 1
    Private Const FT_OPEN_BY_DESCRIPTION As Int32 = 2

    Private Const GENERIC_READ As Int32 = &H80000000
    Private Const GENERIC_WRITE As Int32 = &H40000000
    Private Const OPEN_EXISTING As Int32 = 3
    Private Const FILE_ATTRIBUTE_NORMAL As Int32 = &H80

    Private Declare Function FT_ListDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByVal arg1 As Int32, ByRef arg2 As Byte, ByVal dwFlags As Int32) As Int32
    Private Declare Function FT_GetNumDevices Lib "FTD2XX.DLL" Alias "FT_ListDevices" (ByRef arg1 As Int32, ByVal arg2 As String, ByVal dwFlags As Int32) As Int32
    Private Declare Function FT_GetComPortNumber Lib "FTD2XX.DLL" Alias "FT_GetComPortNumber" (ByVal ftHandle As Int32, ByRef lplComPortNumber As Int32) As Int32
    Private Declare Function FT_W32_CreateFile Lib "FTD2XX.DLL" Alias "FT_W32_CreateFile" (ByRef pvArg1 As Byte, ByVal dwAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As Int32, ByVal dwCreate As Int32, ByVal dwAttrsAndFlags As Int32, ByVal hTemplate As Int32) As Int32
    Private Declare Function FT_Close Lib "FTD2XX.DLL" Alias "FT_Close" (ByVal ftHandle As Int32) As Int32

    Public Shared Function GetNumDevices() As Int32
        Dim numdevices As Int32 = 0
        Dim arg As String = Nothing
        FT_GetNumDevices(numdevices, arg, FT_LIST_BY_NUMBER_ONLY)
        Return numdevices

    End Function

    Public Shared Function GetComPorts() As List(Of String)
        Dim res As New List(Of String)
        Dim hHandle As Int32
        Dim baCOMPort As Int32
        Dim iNumDevs As Int32 = 0
        iNumDevs = GetNumDevices()
        If iNumDevs > 0 Then
            For i As Int32 = 0 To iNumDevs - 1
                Dim baOriginalName(64 - 1) As Byte
                Try
                    If FT_ListDevices(i, baOriginalName(0), FT_OPEN_BY_SERIAL_NUMBER Or FT_LIST_BY_INDEX) <> FT_OK Then
                        Continue For
                    End If
                    hHandle = FT_W32_CreateFile(baOriginalName(0), _
                                  GENERIC_READ Or GENERIC_WRITE, _
                                  0, 0, OPEN_EXISTING, _
                                  FILE_ATTRIBUTE_NORMAL Or FT_OPEN_BY_SERIAL_NUMBER, 0)
                    If (hHandle > 0) Then
                        baCOMPort = 0
                        If (FT_GetComPortNumber(hHandle, baCOMPort) = FT_OK) Then
                            res.Add("COM" & baCOMPort.ToString())
                        End If
                        FT_Close(hHandle)
                    End If
                Catch ex As Exception

                End Try
            Next
        End If


        Return res

    End Function


End Class
