' Finds and checks a scale connected over a serial port. TestPort sends a version command and
' reads version data up to three times, records the port and version in FoundSerialPort and
' FoundVersion, and grades the answer as NONE, VER or RELF. Verify_Port grades
' FMain.CommunicationPort and may retry it at 9600 baud or offer ScanPorts, which tries setting
' combinations until one answers and serializes it. The overload that takes a Version then
' compares the found version with the expected one and asks the user before accepting a mismatch.
Imports Dallaza.Communication
Imports Dallaza.Instruments
Imports System.Threading

Public Class ScanPort

    Private Const DTXT_COM_NOVERMATCH As String = "Software's version does not match the one of the scale connected! Continue?"
    Private Const DTXT_COM_AUTOSCAN As String = "You could execute the 'AutoScan' procedure that allow to scan every Rs232 port on your PC to search a connected scale. This may take several minutes.  Execute 'AutoScan' Procedure?"
    Private Const DTXT_COM_NOSCALE As String = "Scale not found"
    Private Const DTXT_COM_ATYPVER As String = "Scale answered in an atypical way. It is possible that you connected a obsolete instrument. Do you want to select?"
    Private Const DTXT_COM_WARNING As String = "Warning"
    Private Const DTXT_PRN_DIFFVER As String = "DIFFERENT VERSIONS"
    Private Const DTXT_PRN_CONFAILED As String = "Connection Failed!"
    Private Const DTXT_COMMUNICATION_ERROR As String = "COMMUNICATION ERROR"

    ''' <summary>
    ''' Set by TestPort whenever the version command finishes without an error, even when neither
    ''' check succeeds, so after a failed test it may still hold the last port tried.
    ''' </summary>
    Private m_FoundSerialPort As SerialPort
    Private m_FoundVersion As Version
    ''' <summary>
    ''' Whether FMain.CommunicationPort was already open when Verify_Port started; nothing in this
    ''' class reads it back.
    ''' </summary>
    Private m_WasOpen As Boolean


    Public Sub New()
        m_FoundSerialPort = New SerialPort("Port.xml")
        m_FoundVersion = New Version
        m_WasOpen = False
    End Sub

    Public Property FoundSerialPort() As SerialPort
        Get
            Return m_FoundSerialPort
        End Get
        Set(ByVal value As SerialPort)
            m_FoundSerialPort = value
        End Set
    End Property
    Public Property FoundVersion() As Version
        Get
            Return m_FoundVersion
        End Get
        Set(ByVal value As Version)
            m_FoundVersion = value
        End Set
    End Property
    Public Property WasOpen() As Boolean
        Get
            Return m_WasOpen
        End Get
        Set(ByVal value As Boolean)
            m_WasOpen = value
        End Set
    End Property

    ''' <summary>
    ''' NONE means no answer, VER means the version command answered but version data was not read,
    ''' and RELF means version data was read.
    ''' </summary>
    Public Enum ResponseLevel
        NONE = 0
        VER = 1
        RELF = 2
    End Enum

#Region "Methods"

    Public Function ScanPorts() As Boolean

        Dim baudrates() As Integer = {115200, 57600, 38400, 19200, 9600, 4800, 2400, 1200}
        Dim p As Integer = 1
        Dim d As Integer
        Dim par As Integer
        ' Nested order: ports 1 to 16, parity 0 to 2, data bits 8 then 7, stop bits 1 then 2, then
        ' the eight baud rates from fastest down, 1536 combinations in all. A silent combination
        ' costs at least three 2 s pauses in TestPort, so a full scan with no answer takes over
        ' two and a half hours.
        While p <= 16
            par = 0
            While par <= 2
                Dim s As Integer = 8
                While s >= 7
                    Dim st As Integer = 1
                    While st <= 2
                        Dim scp As SerialPort
                        For d = 0 To baudrates.Length - 1
                            scp = New SerialPort(p, baudrates(d), s, CType(par, Dallaza.Communication.Rs232.DataParity), CType(st, Dallaza.Communication.Rs232.DataStopBit))
                            Dim test As ResponseLevel = TestPort(scp)
                            If (test <> ResponseLevel.NONE) Then
                                ' The first combination graded VER or RELF is saved and ends the
                                ' scan; TestPort has already stored it in FoundSerialPort.
                                scp.Serialize("")
                                Return True
                            End If
                        Next d
                        st = st + 1
                    End While
                    s = s - 1
                End While
                par = par + 1
            End While
            p = p + 1
        End While
        Return False
    End Function

    Public Function Verify_Port(ByVal Version As Version, Optional ByVal SkipScan As Boolean = False, Optional ByVal skipfwcheck As Boolean = False, Optional ByVal ask_relf As Boolean = False) As Boolean
        Dim port_ok As Boolean = Verify_Port(SkipScan, ask_relf)
        Dim my_version As String = ""
        Dim work_version As String = ""
        Try
            ' Compares characters 0 to 7 and 10 to 17 of each ay string, ignoring 8, 9 and
            ' anything after 17; a string shorter than 18 characters throws and turns the result
            ' into a failure.
            my_version = Me.FoundVersion.ay.Substring(0, 8) & Me.FoundVersion.ay.Substring(10, 8)
            work_version = Version.ay.Substring(0, 8) & Version.ay.Substring(10, 8)
        Catch ex As Exception
            port_ok = False
        End Try
        If port_ok Then
            ' A mismatch is accepted only if the user answers Yes; skipfwcheck skips both the
            ' comparison and the question.
            If Not skipfwcheck AndAlso Not my_version = work_version AndAlso MessageBox.Show(FMain.Dictionary.GetText("TXT_COM_NOVERMATCH", _
                DTXT_COM_NOVERMATCH), FMain.Dictionary.GetText("TXT_PRN_DIFFVER", DTXT_PRN_DIFFVER), _
            MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                port_ok = False
            End If
        Else
            ' A failed port check and a too-short version string both lead to this message.
            MessageBox.Show(FMain.Dictionary.GetText("TXT_PRN_CONFAILED", DTXT_PRN_CONFAILED), FMain.Dictionary.GetText("TXT_COMMUNICATION_ERROR", DTXT_COMMUNICATION_ERROR), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        Return port_ok
    End Function
    Public Function Verify_Port(Optional ByVal SkipScan As Boolean = False, Optional ByVal ask_relf As Boolean = False) As Boolean
        Dim port As SerialPort = FMain.CommunicationPort
        Me.WasOpen = port.IsOpen
        Try
            ' With ask_relf, version data is read once before testing and the result is discarded.
            If (ask_relf) Then
                Dim _version As New Version
                _version.Read(port)
            End If

            Dim MachineResponse As ResponseLevel = TestPort(port)
            ' Only a silent port in SkipScan mode whose baud rate is not locked gets a second test
            ' at 9600 baud.
            If (MachineResponse = ResponseLevel.NONE And SkipScan) AndAlso Not port.Port232.LockBaudRate Then
                port.SetBaudRate(9600)
                MachineResponse = TestPort(port)
            End If
            Select Case MachineResponse
                Case ScanPort.ResponseLevel.NONE
                    If (Not SkipScan) Then
                        ' Without SkipScan the user may start ScanPorts, whose result becomes the
                        ' return value; ScanPorts tests new port objects, not
                        ' FMain.CommunicationPort.
                        If MessageBox.Show(FMain.Dictionary.GetText("TXT_COM_AUTOSCAN", DTXT_COM_AUTOSCAN), FMain.Dictionary.GetText("TXT_COM_NOSCALE", DTXT_COM_NOSCALE), MessageBoxButtons.YesNo, MessageBoxIcon.Error) = Windows.Forms.DialogResult.Yes Then
                            Return Me.ScanPorts()
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Case ScanPort.ResponseLevel.VER
                    ' A VER answer is accepted only when the user chooses Yes, with No as the
                    ' default button; No falls through to False.
                    If (DialogResult.Yes = MessageBox.Show(FMain.Dictionary.GetText("TXT_COM_ATYPVER", DTXT_COM_ATYPVER), FMain.Dictionary.GetText("TXT_COM_WARNING", DTXT_COM_WARNING), MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)) Then
                        Return True
                    End If
                Case ScanPort.ResponseLevel.RELF
                    Return True
            End Select
        Catch ex As Exception
            ' Something went wrong with software - but no breaking exceptions here
            MessageBox.Show(ex.ToString)
        End Try
        Return False
    End Function
#End Region

    Private Function TestPort(ByVal P As SerialPort) As ResponseLevel
        Dim MachineRespVer As Boolean = False
        Dim MachineRespRELF As Boolean = False
        Dim cmd As CommCommandVer
        Dim test As New Version
        Try
            With P
                Dim ind As Integer = 1
                While (ind <= 3)
                    ' Each attempt builds a new command, starts it with 500 and polls Done every
                    ' 10 ms.
                    cmd = New CommCommandVer(P) 'with lower amount of information - faster
                    cmd.Start(500)
                    While Not cmd.Done

                        Thread.Sleep(10)

                    End While

                    ' An attempt counts only if the command ended with error number 0; version
                    ' data is then read as well, and the loop ends as soon as either check
                    ' succeeds.
                    If cmd.LastException.Number = 0 Then
                        MachineRespVer = Not cmd.Response.Trim = ""

                        MachineRespRELF = test.Read(P)
                        Me.m_FoundSerialPort = P
                        Me.m_FoundVersion.ay = test.ay
                        Thread.Sleep(50)

                        If MachineRespVer Or MachineRespRELF Then Exit While
                    End If
                    ' Every failed attempt, the last one included, is followed by a 2 s pause, so
                    ' three silent attempts cost at least 6 s.
                    Thread.Sleep(2000)
                    ind += 1
                End While

                ' Now I analyze RELF and VER final value
                If Not MachineRespVer AndAlso Not MachineRespRELF Then
                    ' Complete mismatch - indicate not found
                    Return ResponseLevel.NONE
                ElseIf MachineRespVer AndAlso Not MachineRespRELF Then
                    ' Something strange, port answered to action but not relf - indicate not 
                    ' convinced
                    Return ResponseLevel.VER
                Else
                    ' Reached whenever version data was read, whether or not the version command's
                    ' response was empty.
                    Return ResponseLevel.RELF
                End If

            End With
        Catch ex As Exception
            ' Any exception during testing is graded as no answer.
            Return ResponseLevel.NONE
        End Try
    End Function

End Class
