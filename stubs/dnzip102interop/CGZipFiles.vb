' Stand-in for dnzip102interop.CGZipFiles, the interop class of a COM zip library: it collects
' files and writes them into one zip file, handing the work on to DotNetZip (Ionic.Zip).
Namespace dnzip102interop

    Public Class CGZipFiles
        Private ReadOnly mFiles As New List(Of String)

        ''' <summary>The zip file that MakeZipFile writes.</summary>
        Public Property ZipFileName As String = ""

        ''' <summary>True stores each file under its bare name, False under its folder path.</summary>
        Public Property IgnorePath As Boolean

        Public Sub AddFile(ByVal fileName As String)
            mFiles.Add(fileName)
        End Sub

        ''' <summary>
        ''' Writes every added file into ZipFileName, replacing an older zip of that name. A file
        ''' that does not exist is left out.
        ''' </summary>
        Public Sub MakeZipFile()
            Using zip As New Ionic.Zip.ZipFile()
                For Each f As String In mFiles
                    If Not IO.File.Exists(f) Then Continue For
                    If IgnorePath Then
                        zip.AddFile(f, "")
                    Else
                        zip.AddFile(f)
                    End If
                Next
                zip.Save(ZipFileName)
            End Using
        End Sub
    End Class

End Namespace
