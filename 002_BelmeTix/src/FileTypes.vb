Namespace FileTypes
    ''' <summary>
    ''' The icons of file types, as the system shows files of that type.
    ''' </summary>
    Public Class FileTypes

        ''' <summary>
        ''' The icon of files with the extension filetype ("pdf" or ".pdf"), 16 x 16 when small,
        ''' else 32 x 32; Nothing when the system has none.
        ''' </summary>
        Public Shared Function GetIcon(ByVal filetype As String, ByVal small As Boolean) As Icon
            Dim ext As String = filetype.Trim.TrimStart("."c)
            Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "icon." & ext)
            Dim ico As Icon = Nothing
            Try
                If Not IO.File.Exists(path) Then IO.File.WriteAllBytes(path, New Byte() {})
                ico = Icon.ExtractAssociatedIcon(path)
            Catch ex As Exception
                Return Nothing
            End Try
            If ico Is Nothing Then Return Nothing
            Dim sz As Integer = If(small, 16, 32)
            Return New Icon(ico, sz, sz)
        End Function

    End Class
End Namespace
