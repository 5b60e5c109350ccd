Imports System.ComponentModel
Imports System.IO

''' <summary>
''' Downloads one file over HTTP on a BackgroundWorker, writes it to disk in chunks and reports
''' progress, completion or failure through its events. StartDownload stores the source and
''' destination paths, creates the target folder if needed and starts the worker. DoWork streams the
''' response into the file and records any failure in the shared _error field. RunWorkerCompleted
''' then reads that field to raise either DownloadCompleted or DownloadError. StopDownload only
''' requests cancellation, which the read loop checks before each chunk.
''' </summary>
Public Class Downloader

#Region "Constants"

    Private Const DEFAULT_BUFFER_SIZE As Integer = 4096

#End Region

#Region "Struct"

    ''' <summary>
    ''' Bytes is the running total written so far; TotalSize is the response Content-Length narrowed
    ''' to Integer.
    ''' </summary>
    Public Structure sDownloadInfo
        Dim Bytes As Integer
        Dim TotalSize As Integer
    End Structure

#End Region

#Region "Enums"

    Public Enum eDownloadError As Byte
        None
        Generic
        No_Server_Connection
        Stopped
    End Enum

#End Region

#Region "Variables"

    Private WithEvents bwThread As New BackgroundWorker
    ''' <summary>
    ''' DoWork resets and sets this field on the worker thread, and RunWorkerCompleted reads it
    ''' afterwards to pick which event to raise.
    ''' </summary>
    Private _error As eDownloadError = eDownloadError.None

    Private _sourceFile As String = String.Empty
    Private _destionationFile As String = String.Empty

    Private _downloading As Boolean = False

#End Region

#Region "Properties"

    Public ReadOnly Property Downloading As Boolean
        Get
            Return _downloading
        End Get
    End Property

#End Region

#Region "Methods"

    Public Sub New()

        bwThread.WorkerSupportsCancellation = True
        bwThread.WorkerReportsProgress = True

    End Sub

    Public Sub StartDownload(ByVal version As Version, ByVal destination As String)

        ' For version 1.2.3 the remote name becomes "Update_1.2.3.zip" appended to the cloud
        ' folder, and the same name is joined to destination with a backslash.
        _sourceFile = UpdateManager.ApplicationFolder_Cloud & "Update_" & version.ToString & ".zip"
        _destionationFile = destination & "\Update_" & version.ToString & ".zip"

        StartDownload(_sourceFile, _destionationFile)
    End Sub


    Public Sub StartDownload(ByVal sourceFile As String, ByVal destination As String)
        _sourceFile = sourceFile
        _destionationFile = destination

        If Not Directory.Exists(Path.GetDirectoryName(_destionationFile)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(_destionationFile))
        End If

        ' RunWorkerAsync throws if the worker is still busy, so a second download must wait until
        ' the first has finished.
        bwThread.RunWorkerAsync()

        ' This is raised after RunWorkerAsync returns, so the transfer may already be under way.
        RaiseEvent DownloadStart(Me)
    End Sub

    Public Sub StopDownload()
        ' Does nothing when idle; cancellation takes effect only at the next loop pass in DoWork.
        If bwThread.IsBusy Then bwThread.CancelAsync()
    End Sub

#End Region

#Region "Events"

    Public Event DownloadStart(ByVal sender As Downloader)
    Public Event DownloadCompleted(ByVal sender As Downloader)
    Public Event DownloadError(ByVal sender As Downloader, ByVal errorCode As eDownloadError)
    Public Event DownloadingFileBytes(ByVal sender As Downloader, ByVal info As sDownloadInfo)

#End Region

#Region "Background Worker"

    Private Sub bwThread_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwThread.DoWork

        _downloading = True
        _error = eDownloadError.None

        Dim bufferSize As Integer = DEFAULT_BUFFER_SIZE

        If Not Directory.Exists(Path.GetDirectoryName(_destionationFile)) Then
            Directory.CreateDirectory(Path.GetDirectoryName(_destionationFile))
        End If

        ' If the server check fails, no request is made and the destination file is left
        ' untouched.
        If UpdateManager.CheckServerConnection() Then

            Try

                Dim req As Net.HttpWebRequest = Net.WebRequest.Create(_sourceFile)
                req.Proxy = UpdateManager.getProxy()
                req.Timeout = 2000

                Using resp As Net.HttpWebResponse = req.GetResponse()
                    ' A zero length skips writing entirely, yet _error stays None, so
                    ' DownloadCompleted still fires.
                    If resp.ContentLength <> 0 Then

                        Using stream As Stream = resp.GetResponseStream()

                            ' FileMode.Create truncates any existing file of the same name.
                            Using fs As New FileStream(_destionationFile, FileMode.Create)
                                Dim total As Integer = 0

                                While True

                                    If bwThread.CancellationPending Then
                                        _error = eDownloadError.Stopped
                                        Exit While
                                    End If

                                    ' A VB array bound is its last index, so this allocates
                                    ' bufferSize + 1 bytes, for example 4097.
                                    Dim buffer(bufferSize) As Byte
                                    Dim size As Integer = stream.Read(buffer, 0, buffer.Length)

                                    If size = 0 Then
                                        Exit While
                                    End If

                                    total += size
                                    fs.Write(buffer, 0, size)
                                    fs.Flush()

                                    ' A full read doubles the next buffer and a short read halves
                                    ' it. For example, 8192 halves to 4096 after a 3000-byte read,
                                    ' and the line below keeps it from dropping below 4096.
                                    If size < bufferSize Then
                                        bufferSize = CInt(Math.Round(bufferSize / 2, 0))
                                    Else
                                        bufferSize *= 2
                                    End If

                                    bufferSize = If(bufferSize < DEFAULT_BUFFER_SIZE, DEFAULT_BUFFER_SIZE, bufferSize)

                                    Dim info As New sDownloadInfo
                                    With info
                                        .Bytes = total
                                        .TotalSize = CInt(resp.ContentLength)
                                    End With
                                    ' The percentage is always 0; the real progress travels in
                                    ' UserState as an sDownloadInfo.
                                    bwThread.ReportProgress(0, info)

                                    Threading.Thread.Sleep(5)
                                End While

                                fs.Flush()
                                fs.Close()
                            End Using

                            stream.Close()
                        End Using

                    End If
                End Using

            Catch Ex As Exception
                ' Every exception, including the 2000 ms request timeout, is reported as Generic.
                _error = eDownloadError.Generic
            End Try

        Else
            _error = eDownloadError.No_Server_Connection
        End If

        _downloading = False
    End Sub

    Private Sub bwThread_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bwThread.ProgressChanged
        ' UserState is converted implicitly back to the sDownloadInfo that DoWork passed in.
        RaiseEvent DownloadingFileBytes(Me, e.UserState)
    End Sub

    Private Sub bwThread_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwThread.RunWorkerCompleted
        ' Cancellation ends here too: a stopped download arrives as DownloadError with the Stopped
        ' code.
        If _error = eDownloadError.None Then
            RaiseEvent DownloadCompleted(Me)
        Else
            RaiseEvent DownloadError(Me, _error)
        End If
    End Sub

#End Region

End Class
