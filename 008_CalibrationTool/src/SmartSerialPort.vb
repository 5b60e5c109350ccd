Imports System.IO.Ports

''' <summary>
''' Wraps a SerialPort so that a USB serial adapter unplugged mid-transfer is reported once, and
''' the port object is rebuilt on the next Open.
''' </summary>
Public Class SmartSerialPort

#Region "public members"
    Public Delegate Sub OnRxEventHandler(ByVal c As Char)
    Public Event OnRx As OnRxEventHandler

    Public Delegate Sub OnAbortEventHandler()
    Public Event OnAbort As OnAbortEventHandler

    Public Function Open(ByVal SerialPortName As String, ByVal BaudRate As Integer) As Boolean
        ' A port marked corrupt after an unplug is replaced by a new object rather than
        ' reopened.
        If M_SerialPort Is Nothing Or M_IsSerialPortCorrupt Then
            'create new M_SerialPort when requested to be opened
            M_SerialPort = New SerialPort
            M_SerialPort.BaudRate = BaudRate
            M_SerialPort.Parity = Parity.None
            M_SerialPort.DataBits = 8
            M_SerialPort.StopBits = StopBits.One
        Else
            'make sure port closed before configuring further
            If M_SerialPort.IsOpen Then M_SerialPort.Close()
        End If
        ' Cleared here so that a later unplug is detected and reported again.
        M_IsSerialPortCorrupt = False
        M_SerialPort.PortName = SerialPortName
        M_SerialPort.BaudRate = BaudRate
        ' Reset so that a "port is closed" exception on a port the user did not close is
        ' treated as an unplug.
        M_IsClosedByUser = False

        Try
            M_SerialPort.Open()
            ' Mono on Linux never raises DataReceived, so the port is polled there instead.
            M_RxPoll.Enabled = Type.GetType("Mono.Runtime") IsNot Nothing
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation)
            ' Listeners learn of the failed open only after the message box is dismissed.
            RaiseEvent OnAbort()
        End Try
        Return False
    End Function

    Public Sub Close()
        M_IsClosedByUser = True
        Try
            M_SerialPort.Close()
        Catch ex As Exception
            If Not CheckPortUnpluggedIsHandled(ex) Then
                M_SerialPort = Nothing
            End If
        End Try
    End Sub

    Public Function Write(ByVal text As String) As Boolean
        Try
            M_SerialPort.Write(text)
            Return True
        Catch ex As Exception
            CheckPortUnpluggedIsHandled(ex)
            Return False
        End Try
    End Function

    Public Sub DiscardOutBuffer()
        M_SerialPort.DiscardOutBuffer()
    End Sub

    Public Sub WaitForWriteEnd()
        ' Sleeps 10 ms per pass and pumps the message loop, so the UI stays responsive until
        ' the output buffer drains.
        Do While M_SerialPort.BytesToWrite
            System.Threading.Thread.Sleep(10)
            My.Application.DoEvents()
        Loop
    End Sub

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return M_SerialPort.IsOpen
        End Get
    End Property
#End Region

#Region "protected members"
    Protected WithEvents M_SerialPort As SerialPort
    Protected M_IsSerialPortCorrupt As Boolean
    Protected M_IsClosedByUser As Boolean

    ''' <summary>
    ''' Returns True when the message marks a closed port, and callers then skip their own error
    ''' handling. After a user-requested close, the flag is consumed once and nothing is
    ''' reported.
    ''' </summary>
    Private Function CheckPortUnpluggedIsHandled(ByVal anException As Exception) As Boolean
        If anException.Message.Contains("port is closed") Then
            'port object is still attached to the handle (https://www.microsoft.com/communities/newsgroups/en-us/default.aspx?dg=microsoft.public.vstudio.general&tid=c34531ca-26c7-4504-aee9-68d5c3163171&cat=&lang=&cr=&sloc=&p=1)
            If M_IsClosedByUser Then
                M_IsClosedByUser = False
            Else
                Try
                    ' Set first, so the next Open builds a new port object even if reporting
                    ' throws.
                    M_IsSerialPortCorrupt = True
                    Dim portName As String = M_SerialPort.PortName
                    M_SerialPort = Nothing
                    ErrorManager.ReportMessage(portName & " closed while communicating (USB serial adapter removed)")
                Catch ex As Exception

                End Try
            End If
            Return True
        End If
        Return False
    End Function

    Private Sub m_SerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles M_SerialPort.DataReceived
        Try
            ' Each waiting byte is raised separately through OnRx as a Char.
            Do While M_SerialPort.BytesToRead
                RaiseEvent OnRx(Chr(M_SerialPort.ReadByte))
            Loop
        Catch ex As Exception
            If Not CheckPortUnpluggedIsHandled(ex) Then ErrorManager.ReportException(ex, "in M_SerialPort.DataReceived handler")
        End Try
    End Sub

    ''' <summary>
    ''' A Windows Forms timer, so the bytes reach OnRx on the UI thread, also while a caller waits
    ''' in a DoEvents loop.
    ''' </summary>
    Protected WithEvents M_RxPoll As New System.Windows.Forms.Timer With {.Interval = 10}
    Private M_IsPolling As Boolean

    Private Sub M_RxPoll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles M_RxPoll.Tick
        If M_IsPolling Then Return
        If M_SerialPort Is Nothing OrElse Not M_SerialPort.IsOpen Then
            M_RxPoll.Enabled = False
            Return
        End If
        M_IsPolling = True
        m_SerialPort_DataReceived(M_SerialPort, Nothing)
        M_IsPolling = False
    End Sub

    Private Sub M_SerialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles M_SerialPort.ErrorReceived
        MsgBox("_CommunicationError")
    End Sub
#End Region
End Class
