Imports Dallaza.Communication

''' <summary>
''' Writes a setup read by CommCommandReadSetup: opens the setup area, sends each S2 line of the
''' setup and waits for its OK, reporting progress, then closes the area. The first line that is
''' not accepted ends the writing with its error. The link stays at its baud rate.
''' </summary>
Public Class CommCommandWriteSetup
    Inherits CommCommand
    Private mSetup As String

    Public Sub New(ByVal CommPort As CommPort, ByVal SetupHex As String)
        MyBase.New(CommPort, "WRITE SETUP", "")
        mSetup = SetupHex
        MyBase.TimeOut = 1000
    End Sub

    Public Overrides Sub Start()
        m_Done = False
        mException = Nothing
        Dim lines As String() = mSetup.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim sent As New Text.StringBuilder
        Dim area As New CommCommandSetSetupFlashArea(mCommPort)
        area.Start(2000)
        If area.LastException.Number <> 0 Then
            mException = area.LastException
        Else
            For Each line As String In lines
                Dim frame As New CommCommandSend(mCommPort, line)
                frame.ResponsePattern = "OK\r\n"
                frame.Start(MyBase.TimeOut)
                If frame.LastException.Number <> 0 Then
                    mException = frame.LastException
                    Exit For
                End If
                sent.Append(line & vbCrLf)
                OnProgress(New CommCommandProgressEventArgs(sent, mSetup.Length))
            Next
            Dim close As New CommCommandCloseSetupArea(mCommPort)
            close.Start(2000)
        End If
        m_Done = True
    End Sub
End Class
