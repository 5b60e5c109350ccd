' A ComboBox that lists the machine's serial ports and keeps that list current by polling once a
' second. On each tick, Timer_ComUpdate reads the names through GetSerialPortNames. Only when they
' differ from the items does it call Fill to rebuild the list, and then it restores the selection.
' Fill selects PreferredSerialPortName when that port is present. A port that vanishes is
' remembered and selected again when it comes back.
Imports System.IO.Ports


Public Class ComboBoxForSerialPorts
    Inherits ComboBox


#Region "Constructor"

    ''' <summary>
    ''' Name that was selected when its port left the list; it is selected again, and this field
    ''' cleared, on the first refill that finds it.
    ''' </summary>
    Protected m_serialPortNameDisappeared As String = ""
    ''' <summary>
    ''' True only while the tick rebuilds the list and resets the selection; False at all other
    ''' times in this class.
    ''' </summary>
    Protected m_serialPortAutomaticChange As Boolean = False
    Protected PreferredSerialPortName As String = ""

    ''' <summary>
    ''' The timer field's initializer runs before this body, so the timer already exists here;
    ''' polling starts at construction.
    ''' </summary>
    Public Sub New()
        Timer_ComUpdate.Interval = 1000
        Timer_ComUpdate.Enabled = True
    End Sub

#End Region


#Region "Properties"

    Public ReadOnly Property IsValidPortSelected As Boolean
        Get
            ' True whenever the box shows any text; the text is not checked against the items.
            Return Me.Text <> ""
        End Get
    End Property

#End Region


#Region "Public Methods"

    '''<summary>
    '''Sets the preferred com port which is preferred for command channel to platform
    '''</summary>
    '''<param name="PortName"></param>
    Public Sub SetPreferredSerialPortName(ByVal PortName As String)
        PreferredSerialPortName = PortName
        ' Refills at once, because the tick refills only when the port list changes, so the
        ' preference would otherwise wait for a plug or unplug.
        Fill()
    End Sub

#End Region


#Region "Private Methods"

    '''<summary>
    '''Gets all com ports (strings) which have com controller 
    '''</summary>
    '''<returns></returns>
    Private Function GetSerialPortNames() As List(Of String)
        Dim result As New List(Of String)
        ' If listing the ports throws, the exception is swallowed and the names gathered so far,
        ' possibly none, are sorted and returned.
        Try
            For Each port In SerialPort.GetPortNames
                Dim portWithoutLastDigit As String
                If port.StartsWith("COM") Then
                    ' A name ending in a non-digit loses that last character, e.g. "COM5x" becomes
                    ' "COM5".
                    If Not Char.IsDigit(port, port.Length - 1) Then portWithoutLastDigit = port.Remove(port.Length - 1, 1) Else portWithoutLastDigit = port
                    ' Trimming can make two names equal, so each name is added once.
                    If Not result.Contains(portWithoutLastDigit) Then result.Add(portWithoutLastDigit)
                ElseIf port.StartsWith("/dev/") AndAlso Not result.Contains(port) Then
                    ' This machine's serial ports, as Mono lists them on Linux.
                    result.Add(port)
                End If
            Next port
        Catch ex As Exception

        End Try
        ' A fixed order lets the tick compare this list with the items position by position.
        result.Sort(New NaturalStringComparer(True))
        Return result
    End Function

    Private Sub Timer_ComUpdate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer_ComUpdate.Tick
        ' A disabled box, including one in the middle of Fill, is not refreshed.
        If Enabled Then
            Dim ComNames As List(Of String) = GetSerialPortNames()
            Dim NeedsFill As Boolean = False

            If Items.Count <> ComNames.Count Then
                NeedsFill = True
            Else
                For I As Integer = 0 To ComNames.Count - 1
                    Dim ItemStr As String = Items(I).ToString
                    ' All items come from GetSerialPortNames, so every one starts with "COM" or
                    ' "/dev/" and is compared.
                    If ItemStr.StartsWith("COM") Or ItemStr.StartsWith("/dev/") Then
                        If ItemStr <> ComNames(I) Then
                            NeedsFill = True
                            Exit For
                        End If
                    End If
                Next
            End If

            If NeedsFill Then
                m_serialPortAutomaticChange = True
                ' Text is read before Fill, because Fill clears the items and selects the
                ' preferred or first port.
                Dim CurrentStr As String = Me.Text
                Fill()
                ' Example: COM3 is selected and unplugged, so the refill lacks it, "COM3" is
                ' remembered and Fill's choice stays; when COM3 returns, the next refill selects
                ' it again.
                If Not Items.Contains(CurrentStr) Then
                    m_serialPortNameDisappeared = CurrentStr
                Else
                    If Items.Contains(m_serialPortNameDisappeared) Then
                        SelectedItem = m_serialPortNameDisappeared
                        m_serialPortNameDisappeared = ""
                    Else
                        SelectedItem = CurrentStr
                    End If
                End If
                m_serialPortAutomaticChange = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects PreferredSerialPortName's index, or index 0 when that name is absent; with no ports,
    ''' nothing is selected. The box ends enabled even if it was disabled before the call.
    ''' </summary>
    Private Sub Fill()
        Dim InstrumentAtPortIndex As Integer = 0
        Dim I As Integer = 0
        Dim DropedDownState As Boolean = DroppedDown

        Enabled = False 'otherwise may sometimes produce error when Fill is called frequently 
        ' Sorted stays False so the items keep GetSerialPortNames' order, which the tick's
        ' comparison relies on.
        Sorted = False

        Items.Clear()
        For Each Item In GetSerialPortNames()
            Items.Add(Item)
            If Item = PreferredSerialPortName Then
                InstrumentAtPortIndex = I
            Else
                I = I + 1
            End If
        Next

        If (InstrumentAtPortIndex >= 0) And (InstrumentAtPortIndex < Items.Count) Then
            SelectedIndex = InstrumentAtPortIndex 'OK, InstrumentAtPortIndex was found continue
            Enabled = True

            Enabled = True

            DroppedDown = DropedDownState

        End If
        Enabled = True
    End Sub

#End Region


#Region "Public Delegate"

    Public Delegate Sub OnSelectedPortChanged()

#End Region


#Region "Private Subs and Functions"

    ''' <summary>
    ''' WithEvents lets Timer_ComUpdate_Tick attach through its Handles clause.
    ''' </summary>
    Friend WithEvents Timer_ComUpdate As New Timer


#End Region

End Class
