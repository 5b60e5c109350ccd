' The program starts in Main, which builds the console form, loads product data, applies the
' product icon when there is one, and hands the command-line arguments to the form. It then runs
' the message loop until the form closes. Scale sends instrument commands over a serial port and
' blocks the caller until each one finishes, with bounded retries in several methods. EEPROM
' records are read by writing and reading the port directly, with a checksum test. WaitScaleReady
' finds the scale either at 115200 baud or at the default rate from a port XML file, and can
' switch both ends to 115200. SetHighBaudRate and CheckHighBaudRate build on it.
Imports System.Threading
Imports Dallaza.Instruments
Imports Dallaza.Communication
Imports System.Globalization

Module MMain

    <STAThread()>
    Public Function Main(ByVal CmdArgs() As String) As Integer
        ' Process Command Line Arguments in Main
        Return RunApp(CmdArgs)
    End Function

    ''' <summary>
    ''' Returns 0 whatever happens in the form. Application.Run blocks until the form closes, so the
    ''' return only happens after that.
    ''' </summary>
    Private Function RunApp(ByVal CmdArgs() As String) As Integer

        Dim c As System.Windows.Forms.Form

        c = New FConsole()
        Dallaza.Product.LoadProduct()
        If Dallaza.Product.WCIcon IsNot Nothing Then c.Icon = Dallaza.Product.WCIcon

        ' The cast is needed because c is declared as the base Form type.
        CType(c, FConsole).ApplicationArguments = CmdArgs

        Application.Run(c)
        Return 0
    End Function

End Module


''' <summary>
''' Wraps scale commands on a Dallaza serial port: each command is created, started, polled until
''' Done and disposed. A LastException.Number of 0 means success.
''' </summary>
Public Class Scale
    ''' <summary>
    ''' Outside code sets this to cut short GetWeight's retries. GetWeight clears it on entry, so a
    ''' stop request only affects a read that is already running.
    ''' </summary>
    Private m_StopCom As Boolean = False
    ''' <summary>
    ''' Stability of the last GetWeight result. It is forced to False when the read fails.
    ''' </summary>
    Private m_Stable As Boolean = True

    Public Class ALIBI_VALUE
        Public GrossWeight As Dallaza.DataWeight
        Public TareWeight As Dallaza.DataWeight
        Public PidValue As String
    End Class

    Public Property StopCom() As Boolean
        Get
            Return m_StopCom
        End Get
        Set(value As Boolean)
            m_StopCom = value
        End Set
    End Property
    Public ReadOnly Property Stable() As Boolean
        Get
            Return m_Stable
        End Get
    End Property

    Public Sub MakeTare(m_Serial As Dallaza.Communication.SerialPort)
        Dim m_Tare As Dallaza.Instruments.CommCommandTare
        m_Tare = New Dallaza.Instruments.CommCommandTare(m_Serial)
        m_Tare.Start()
    End Sub

    Public Sub MakeZero(m_Serial As Dallaza.Communication.SerialPort)
        Dim m_Zero As Dallaza.Instruments.CommCommandZero

        m_Zero = New Dallaza.Instruments.CommCommandZero(m_Serial)
        m_Zero.Start()
    End Sub

    Public Function GetWeight(m_Serial As Dallaza.Communication.SerialPort) As String
        Dim res As String
        Dim m_WtReader As CommCommandReadWeight = Nothing
        Dim m_CycleNum As Integer
        ' Allows up to five attempts: the loop repeats while the command failed, attempts remain
        ' and StopCom is not set.
        m_CycleNum = 5
        m_StopCom = False

        Do
            ' leggi peso
            If m_WtReader IsNot Nothing Then m_WtReader.Dispose()

            m_WtReader = New Dallaza.Instruments.CommCommandReadWeight(m_Serial)
            m_WtReader.AbsoluteTimeout = 3000
            m_WtReader.Start(2000)

            While m_WtReader.Done = False
                System.Threading.Thread.Sleep(10)
            End While
            m_CycleNum -= 1
        Loop While m_WtReader.LastException.Number <> 0 AndAlso m_CycleNum > 0 AndAlso Not m_StopCom

        If m_WtReader.LastException.Number = 0 Then
            ' lettura corretta

            res = m_WtReader.Weight.ToString
            m_Stable = m_WtReader.Weight.Stable
        Else
            ' On failure the caller gets a dash instead of a weight string, and Stable reads
            ' False.
            res = "-"
            m_Stable = False
        End If
        m_WtReader.Dispose()
        Return (res)
    End Function

    Public Function GetAlibiPID(m_serial As Dallaza.Communication.SerialPort) As ALIBI_VALUE
        Dim cmd As CommCommandAlibiPID
        Dim value As ALIBI_VALUE = Nothing
        ' With cycle_num at 1 the loop runs exactly once, so there is no retry. On failure the
        ' function returns Nothing.
        Dim cycle_num As Integer = 1

        Do
            ' leggi peso
            cmd = New Dallaza.Instruments.CommCommandAlibiPID(m_serial)
            cmd.Start(2000)

            While cmd.Done = False
                Thread.Sleep(10)
            End While
            cycle_num -= 1
        Loop While cmd.LastException.Number <> 0 AndAlso cycle_num > 0

        If cmd.LastException.Number = 0 Then
            ' lettura corretta
            value = New ALIBI_VALUE
            value.GrossWeight = cmd.GrossWeight
            value.TareWeight = cmd.TareWeight
            value.PidValue = cmd.PID
        End If
        cmd.Dispose()
        Return (value)
    End Function

    Public Function GetVer(m_Serial As Dallaza.Communication.SerialPort) As String
        Dim m_Ver As CommCommandVer

        ' leggi firmware
        m_Ver = New Dallaza.Instruments.CommCommandVer(m_Serial)
        ' Response is returned whether or not the command failed, so on error the caller gets
        ' whatever Response holds.
        m_Ver.Start(500)

        While m_Ver.Done = False
            System.Threading.Thread.Sleep(10)
        End While

        Dim res As String = m_Ver.Response
        m_Ver.Dispose()
        Return res
    End Function

    Public Function GetEepromPresent(m_serial As Dallaza.Communication.SerialPort) As Integer
        Dim cmd As Dallaza.Instruments.CommCommandEepromPresent
        cmd = New Dallaza.Instruments.CommCommandEepromPresent(m_serial)
        cmd.Start(500)

        While cmd.Done = False
            System.Threading.Thread.Sleep(10)
        End While
        ' Returns the raw error number, so 0 means the command succeeded and any other value is
        ' the failure code.
        Dim res = cmd.LastException.Number
        cmd.Dispose()
        Return res
    End Function

    Public Function GetEepromAvailableRecords(m_serial As Dallaza.Communication.SerialPort, ByRef ok As Boolean) As Integer
        Dim res As Integer
        Dim cmd As Dallaza.Instruments.CommCommandEepromRecords
        cmd = New Dallaza.Instruments.CommCommandEepromRecords(m_serial)
        cmd.Start(500)

        While cmd.Done = False
            System.Threading.Thread.Sleep(10)
        End While
        ' The same Integer carries either the record count or, when ok is False, the error number,
        ' so callers must check ok to tell them apart.
        If cmd.LastException.Number = 0 Then
            ok = True
            res = cmd.NumRecords
        Else
            ok = False
            res = cmd.LastException.Number
        End If
        cmd.Dispose()
        Return res
    End Function

    ''' <summary>
    ''' Works on the port directly rather than through a command object. It sends EERREC with the
    ''' record number padded to three digits (7 becomes "EERREC,007"), collects the reply, and
    ''' retries up to five times until the checksum matches. The last reply is returned even when ok
    ''' stays False.
    ''' </summary>
    Public Function GetEepromRecord(m_serial As Dallaza.Communication.SerialPort, rec As Integer, ByRef ok As Boolean) As String

        Dim res As String = ""
        Dim te As Double
        Dim max As Integer = 5
        ' The silence window is one second when Port is 0 and 0.2 seconds otherwise.
        If m_serial.Port = 0 Then
            te = 1
        Else
            te = 0.2
        End If
        Dim req As String = "EERREC," & Format(rec, "000") & vbCrLf
        Dim ctrl As Integer
        ok = False

        While Not ok AndAlso max > 0
            res = ""
            m_serial.Write(req)
            Dim tmr As Double = DateAndTime.Timer
            ' Each non-empty read restarts the window, so reading ends only after te seconds pass
            ' with no new data.
            While Math.Abs(DateAndTime.Timer - tmr) < te
                Dim dt = m_serial.Read
                res += dt
                If dt <> "" Then
                    tmr = DateAndTime.Timer
                End If
            End While
            If res <> "" Then
                ' controlla crc
                ctrl = 0
                Dim j, i As Integer
                With res
                    i = .IndexOf("CRC=")
                    If i >= 0 Then
                        j = i - 1
                        While .Substring(j, 1) = " "
                            j -= 1
                        End While
                        For k = 0 To j
                            Dim c As Integer = Asc(.Substring(k, 1))
                            ctrl = ctrl + c
                            ctrl = ctrl Mod 256

                        Next
                        ' If fewer than two characters follow "CRC=", s is empty, TryParse fails
                        ' and the attempt counts as bad.
                        Dim s As String = If(.Length >= i + 6, .Substring(i + 4, 2), "")
                        Dim j1 As Integer
                        If Integer.TryParse(s, NumberStyles.AllowHexSpecifier, CultureInfo.CurrentCulture.NumberFormat, j1) Then
                            If j1 = ctrl Then
                                ok = True
                            End If
                        End If
                    End If
                End With
            End If
            max -= 1
        End While

        Return res

    End Function

    Public Function FormatEeprom(m_serial As Dallaza.Communication.SerialPort) As Boolean
        Dim cmd As Dallaza.Instruments.CommCommandEepromFormat
        cmd = New Dallaza.Instruments.CommCommandEepromFormat(m_serial)
        ' Formatting gets a start argument of 10000, far longer than the 500 used by the other
        ' EEPROM queries.
        cmd.Start(10000)

        While cmd.Done = False
            System.Threading.Thread.Sleep(10)
        End While
        Dim res = cmd.LastException.Number
        cmd.Dispose()
        Return res = 0
    End Function

    ''' <summary>
    ''' Acts only when Port is above 0 and the baud rate is not locked. Returns True only if the
    ''' port ends at 115200, including when it was already there.
    ''' </summary>
    Public Function SetHighBaudRate(Serial As Dallaza.Communication.SerialPort) As Boolean
        Dim res As Boolean = False
        If Serial.Port > 0 AndAlso Not Serial.Port232.LockBaudRate Then
            If WaitScaleReady(Serial, True) Then
                CheckHighBaudRate(Serial)
            End If
            If Serial.Port232.BaudRate = 115200 Then
                res = True
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' Probes with a version request. If that fails, WaitScaleReady is called without the
    ''' high-speed switch, so it falls back to the default baud rate.
    ''' </summary>
    Public Shared Sub CheckHighBaudRate(comport As Dallaza.Communication.SerialPort)
        Dim cmd As New Dallaza.Instruments.CommCommandVer(comport)
        cmd.Start(500)

        While cmd.Done = False
            System.Threading.Thread.Sleep(100)
        End While
        If cmd.LastException.Number <> 0 Then
            WaitScaleReady(comport)

        End If
        cmd.Dispose()

    End Sub

    ''' <summary>
    ''' Returns True once a version request succeeds. At 115200 a single probe is tried first. If
    ''' that fails, or the port is slower, the port is reset to the default rate and probed up to
    ''' ten times, then optionally switched to 115200.
    ''' </summary>
    Public Shared Function WaitScaleReady(comport As Dallaza.Communication.SerialPort, Optional hi_baudrate As Boolean = False) As Boolean
        Dim cmd As Dallaza.Instruments.CommCommandVer
        Dim max As Integer = 10
        Dim res As Boolean = False

        If comport.Port232.BaudRate = 115200 Then
            cmd = New Dallaza.Instruments.CommCommandVer(comport)
            cmd.Start(2000)

            While cmd.Done = False
                System.Threading.Thread.Sleep(100)
            End While
            If cmd.LastException.Number = 0 Then
                res = True
            End If
            cmd.Dispose()
        End If

        If Not res Then

            Dim DefaultPort As Dallaza.Communication.SerialPort

            ' Each console instance reads its own default settings file: NumInstance 0 uses
            ' Port.xml, and NumInstance 2 uses Port3.xml.
            If (FConsole.NumInstance > 0) Then
                DefaultPort = New SerialPort("Port" + (FConsole.NumInstance + 1).ToString + ".xml")
            Else
                DefaultPort = New SerialPort("Port.xml")
            End If

            If comport.Port232.BaudRate <> DefaultPort.Port232.BaudRate Then
                comport.SetBaudRate(DefaultPort.Port232.BaudRate)
            End If
            Do
                ' When Port is 0 the port is closed and reopened on every attempt.
                If comport.Port = 0 Then
                    comport.Close()
                End If
                ' max counts down from 10 to 1. The first three attempts run back to back, and
                ' attempts four to ten each wait 2.5 seconds first.
                If max < 8 Then
                    Thread.Sleep(2500)
                End If
                If comport.Port = 0 Then
                    comport.Open()
                End If
                ' verifica attivita' rs232
                res = False
                If comport.Port > 0 OrElse comport.IsOpen Then
                    cmd = New Dallaza.Instruments.CommCommandVer(comport)
                    cmd.Start(2000)

                    While cmd.Done = False
                        System.Threading.Thread.Sleep(100)
                    End While
                    If cmd.LastException.Number = 0 Then
                        res = True
                    End If
                    cmd.Dispose()
                End If

                max -= 1
                ' Lets the UI process messages between attempts, since the pauses alone add up to
                ' 17.5 seconds.
                Application.DoEvents()


            Loop While Not res AndAlso max > 0
            If res Then
                ' The scale is asked to switch first. The local port moves to 115200 only after
                ' the scale answers OK plus a carriage return, so both ends change together.
                If hi_baudrate Then
                    Thread.Sleep(100)
                    Dim cmd_br As New Dallaza.Instruments.CommCommandSetHighBaudRate(comport)
                    cmd_br.ResponsePattern = "OK" & vbCr
                    cmd_br.Start(200)
                    While cmd_br.Done = False
                        System.Threading.Thread.Sleep(100)

                    End While
                    If cmd_br.LastException.Number <> 0 Then
                        ' forzo errore comunicazione
                        Dim t0 As Double
                        t0 = DateAndTime.Timer
                        ' Busy-waits three seconds before reporting failure, blocking the calling
                        ' thread without processing messages.
                        While Math.Abs(DateAndTime.Timer - t0) < 3
                        End While
                        res = False
                    Else
                        comport.SetBaudRate(115200)

                    End If
                    cmd_br.Dispose()
                End If
            End If
        End If
        Return res
    End Function


End Class
