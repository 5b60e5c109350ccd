Imports System.IO
Imports System.Net

Public Class NewVersionFeatures
    Private mUrl As String
    Private mFeatureFile As String
    Private mLocalPath As String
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
    Public Function HasNewFeatures(Optional default_proxy As Boolean = True) As Boolean
        Dim has_new_version As Boolean = False
        Dim request As HttpWebRequest = Nothing
        Dim url As String = mUrl
        Try
            request = HttpWebRequest.Create(url & "/" & mFeatureFile)
            request.Timeout = 2000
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
        Try
            request = HttpWebRequest.Create(url)
            request.Timeout = 2000
            If Not default_proxy Then
                request.Proxy = New WebProxy
            End If
            Dim response As WebResponse = request.GetResponse()
            If response.ContentLength > 0 Then
                If Not Directory.Exists(mLocalPath) Then
                    Directory.CreateDirectory(mLocalPath)
                End If
                For Each fn In Directory.GetFiles(mLocalPath)
                    IO.File.Delete(fn)
                Next
                Dim ffeature As New FileStream(mLocalPath & "\" & mFeatureFile, FileMode.Create)
                Dim buffer(1023) As Byte
                Dim numread As Integer
                Do
                    numread = response.GetResponseStream.Read(buffer, 0, buffer.Length)
                    ffeature.Write(buffer, 0, numread)
                Loop While numread > 0
                ffeature.Close()
                downloaded = True
            End If
            response.Close()
        Catch ex As Exception

        End Try
        Return downloaded
    End Function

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
                Dim numread As Integer = response.GetResponseStream.Read(buffer, 0, buffer.Length)
                If numread > 0 Then
                    Dim requirements_str As String = System.Text.Encoding.GetEncoding(1252).GetString(buffer, 0, numread)
                    If requirements_str <> "" Then
                        Dim lines() As String = requirements_str.Split(New Char() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        If lines.Length > 0 Then
                            For Each line In lines
                                Dim sepIndex As Integer = line.IndexOf("="c)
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
