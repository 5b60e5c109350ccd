Imports System.IO
Imports System.Net

''' <summary>
''' Talks to the HTTP location in mUrl: it checks for a feature file and downloads it into
''' mLocalPath, and it reads a key=value requirements file. Each request uses a 2000 ms timeout and
''' reports failure through its return value instead of throwing.
''' </summary>
Public Class NewVersionFeatures
    Private mUrl As String
    Private mFeatureFile As String
    Private mLocalPath As String
    ''' <summary>
    ''' Filled only by a HasNewFeatures call that gets a positive length; it stays 0 before that.
    ''' </summary>
    Private mFeatureFileSize As Integer
    Public Sub New(url As String, feature_file As String, local_path As String)
        mUrl = url
        mFeatureFile = feature_file
        mLocalPath = local_path
    End Sub
    Public ReadOnly Property FeatureFileSize As Integer
        Get
            Return mFeatureFileSize
        End Get
    End Property
    ''' <summary>
    ''' True only when the server answers and states a positive Content-Length; errors, timeouts and
    ''' an unknown length (-1) all give False. The slash is added even when mUrl already ends in
    ''' one.
    ''' </summary>
    Public Function HasNewFeatures(Optional default_proxy As Boolean = True) As Boolean
        Dim has_new_version As Boolean = False
        Dim request As HttpWebRequest = Nothing
        Dim url As String = mUrl
        Try
            request = HttpWebRequest.Create(url & "/" & mFeatureFile)
            request.Timeout = 2000
            ' An empty WebProxy has no address, so the request goes out directly instead of
            ' through the system default proxy.
            If Not default_proxy Then
                request.Proxy = New WebProxy
            End If
            Dim response As WebResponse = request.GetResponse()
            If response.ContentLength > 0 Then
                mFeatureFileSize = response.ContentLength
                has_new_version = True
            End If
            response.Close()
        Catch ex As Exception

        End Try
        Return has_new_version
    End Function
    Public Function GetNewFeatures(Optional default_proxy As Boolean = True) As Boolean
        Dim downloaded As Boolean = False
        Dim request As HttpWebRequest = Nothing
        Dim url As String = mUrl
        If Not url.EndsWith("/") Then
            url = url & "/"
        End If
        url = url & mFeatureFile
        Dim response As WebResponse = Nothing
        Dim ffeature As FileStream = Nothing
        Dim tmpfile As String = Nothing
        Try
            request = HttpWebRequest.Create(url)
            request.Timeout = 2000
            If Not default_proxy Then
                request.Proxy = New WebProxy
            End If
            response = request.GetResponse()
            ' Unlike HasNewFeatures, an unknown length (-1) still downloads here; only an explicit
            ' zero is skipped.
            If response.ContentLength <> 0 Then
                If Not Directory.Exists(mLocalPath) Then
                    Directory.CreateDirectory(mLocalPath)
                End If
                ' Writing to a temp file first means the old contents of mLocalPath are deleted
                ' only after the whole body has arrived.
                tmpfile = Path.GetTempFileName()
                ffeature = New FileStream(tmpfile, FileMode.Create)
                Dim buffer(1023) As Byte
                Dim numread As Integer
                Do
                    numread = response.GetResponseStream.Read(buffer, 0, buffer.Length)
                    ffeature.Write(buffer, 0, numread)
                Loop While numread > 0
                ffeature.Close()
                ' Every file in the folder is deleted, not just the old feature file, so
                ' afterwards mLocalPath holds only the new download.
                For Each fn In Directory.GetFiles(mLocalPath)
                    IO.File.Delete(fn)
                Next
                IO.File.Move(tmpfile, mLocalPath & "\" & mFeatureFile)
                downloaded = True
            End If
            response.Close()
        Catch ex As Exception

        Finally
            If ffeature IsNot Nothing Then ffeature.Close()
            If response IsNot Nothing Then response.Close()
            ' Removes the partial temp file whenever a step failed before the move.
            If Not downloaded AndAlso tmpfile IsNot Nothing AndAlso IO.File.Exists(tmpfile) Then IO.File.Delete(tmpfile)
        End Try
        Return downloaded
    End Function

    ''' <summary>
    ''' Parses one key=value pair per line and splits at the first '=', so 'a=b=c' gives Key 'a' and
    ''' Value 'b=c'. Returns Nothing, not an empty list, when the request fails or no line
    ''' qualifies.
    ''' </summary>
    Public Function GetRequirements(requirements_file As String, Optional default_proxy As Boolean = True) As List(Of Requirement)
        Dim requirements As List(Of Requirement) = Nothing
        Dim request As HttpWebRequest = Nothing
        Dim url As String = mUrl
        If Not url.EndsWith("/") Then
            url = url & "/"
        End If
        url = url & requirements_file
        Try
            request = HttpWebRequest.Create(url)
            request.Timeout = 2000
            If Not default_proxy Then
                request.Proxy = New WebProxy
            End If
            Dim response As WebResponse = request.GetResponse()
            If response.ContentLength > 0 Then
                Dim buffer(1023) As Byte
                Dim data As New MemoryStream()
                Dim chunk As Integer
                Do
                    chunk = response.GetResponseStream.Read(buffer, 0, buffer.Length)
                    data.Write(buffer, 0, chunk)
                Loop While chunk > 0
                Dim numread As Integer = CInt(data.Length)
                If numread > 0 Then
                    ' The body is decoded as Windows code page 1252.
                    Dim requirements_str As String = System.Text.Encoding.GetEncoding(1252).GetString(data.ToArray(), 0, numread)
                    If requirements_str <> "" Then
                        ' Splitting on both CR and LF with empty entries removed handles CRLF, LF
                        ' and blank lines alike.
                        Dim lines() As String = requirements_str.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        If lines.Length > 0 Then
                            For Each line In lines
                                Dim sepIndex As Integer = line.IndexOf("="c)
                                ' Lines without '=', or starting with it, are skipped, so an empty
                                ' key is never stored.
                                If sepIndex > 0 Then
                                    Dim req As New Requirement()
                                    req.Key = line.Substring(0, sepIndex)
                                    req.Value = line.Substring(sepIndex + 1)
                                    If (requirements Is Nothing) Then
                                        requirements = New List(Of Requirement)
                                    End If
                                    requirements.Add(req)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            response.Close()
        Catch ex As Exception

        End Try
        Return requirements
    End Function

    Public Class Requirement
        Public Key As String
        Public Value As String
    End Class
End Class
