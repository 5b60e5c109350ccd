' Looks up localized HTML help pages and shows them. Init stores a folder and an ordered list of
' language suffixes in shared fields. Show and HelpAvailable then build file names from folder,
' topic and suffix. Both do nothing, or return False, until Init has supplied a non-empty folder
' and a non-empty list.
Imports System
Imports Dallaza.Dictionary

Public Class Help

#Region "Variables"
    Private Shared mLanguage As List(Of String)
    Private Shared mFilesPath As String = ""
#End Region

    ''' <summary>
    ''' Must run before Show or HelpAvailable. The list is stored by reference, so its order sets
    ''' which language is preferred.
    ''' </summary>
    Public Shared Sub Init(ByVal filespath As String, ByVal language As List(Of String))
        mFilesPath = filespath
        mLanguage = language
    End Sub

    Public Shared Sub Show(ByVal title As String, ByVal argument As String)
        If mFilesPath <> "" AndAlso Not (mLanguage Is Nothing) AndAlso mLanguage.Count > 0 Then
            Dim ii As Integer
            For ii = 0 To mLanguage.Count - 1
                ' The suffix is appended with no separator: folder C:\h, topic "main" and suffix
                ' "_it" give C:\h\main_it.html.
                Dim filename As String = mFilesPath + "\" + argument + mLanguage(ii) + ".html"
                Dim helpfile As String = ""
                If System.IO.File.Exists(filename) Then
                    helpfile = filename
                ElseIf ii = mLanguage.Count - 1 Then
                    filename = mFilesPath + "\" + argument + ".html"
                    If System.IO.File.Exists(filename) Then
                        helpfile = filename
                    End If
                End If
                If helpfile <> "" Then
                    Using f As New FHtmlHelp(title, helpfile)
                        f.ShowDialog()
                    End Using
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Shared Function HelpAvailable(ByVal argument As String) As Boolean
        Dim available As Boolean = False
        If mFilesPath <> "" AndAlso Not (mLanguage Is Nothing) AndAlso mLanguage.Count > 0 Then
            Dim ii As Integer
            For ii = 0 To mLanguage.Count - 1
                ' Returns True exactly when Show would find a page, meaning any suffixed file or
                ' the suffix-less one.
                If System.IO.File.Exists(mFilesPath + "\" + argument + mLanguage(ii) + ".html") Then
                    available = True
                ElseIf System.IO.File.Exists(mFilesPath + "\" + argument + ".html") Then
                    available = True
                End If
                If available Then
                    Exit For
                End If
            Next
        End If
        Return available
    End Function

End Class
