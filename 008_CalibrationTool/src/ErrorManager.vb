''' <summary>
''' Notes what goes wrong while the program runs. The /LOG switch of the command line turns on a log
''' file, CalibrationTool.log beside the program; without it the notes go to the debug output only.
''' </summary>
Public Module ErrorManager

    Private m_LogFileName As String

    Public Sub EnableLog()
        m_LogFileName = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "CalibrationTool.log")
    End Sub

    Public Sub ReportMessage(ByVal Message As String)
        Debug.WriteLine(Message)
        If m_LogFileName IsNot Nothing Then
            Try
                System.IO.File.AppendAllText(m_LogFileName, Now.ToString("yyyy-MM-dd HH:mm:ss.fff ") & Message & Environment.NewLine)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub ReportException(ByVal ex As Exception, ByVal Where As String)
        ReportMessage(ex.GetType().Name & " " & Where & ": " & ex.Message)
    End Sub

End Module
