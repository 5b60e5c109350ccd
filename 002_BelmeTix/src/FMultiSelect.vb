' Shows a modal list-view picker and returns the tag objects of the rows the user picks. The
' caller sets the caption through the constructor, calls Columns once to build equal-width
' headers, then calls AddElement for each row, and may call MultiSelect. Execute then blocks until
' the dialog closes and reports whether OK closed it. That result comes from mExitWithOk, which
' OnAccepted sets. After that, GetSelected reads the selection.
Option Explicit On

Imports Dallaza

Public Class FMultiSelect
    Inherits FormSimpleDialog

    Private mExitWithOk As Boolean

    Public Sub New(ByVal caption As String)
        MyBase.New()
        InitializeComponent()
        Me.Text = caption
    End Sub

    Public Function Execute() As Boolean
        Me.ShowDialog()
        Return mExitWithOk
    End Function
    Public Sub Columns(ByVal cols() As String)
        Dim col As String
        Dim colCnt As Integer = cols.Length
        ' The cols array must hold at least one name, because the width divides by its count. For
        ' example, a list 330 pixels wide with 3 columns gives (330 - 30) \ 3 = 100 pixels each.
        Dim colWidth As Integer = (lstElements.Width - 30) \ colCnt
        For Each col In cols
            lstElements.Columns.Add(col, colWidth, HorizontalAlignment.Center)
        Next
    End Sub
    Public Sub AddElement(ByVal element() As String, ByVal tag As Object)
        Dim obj As New ListViewItem(element)
        obj.Tag = tag
        lstElements.Items.Add(obj)

    End Sub

    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is cmdOk Then
            mExitWithOk = True
        Else
            mExitWithOk = False
        End If
    End Sub
    Public Function GetSelected() As Object()
        Dim selected() As Object
        Dim cnt As Integer
        Dim element As Object

        If lstElements.SelectedItems.Count > 0 Then
            ReDim selected(lstElements.SelectedItems.Count - 1)
            cnt = 0
            For Each element In lstElements.SelectedItems
                ' The element is read as Object, so the Tag lookup is late-bound. It returns
                ' whatever object AddElement attached to the row.
                selected(cnt) = element.tag
                cnt += 1
            Next element
            Return selected
        Else
            ' When no row is selected the result is Nothing rather than an empty array, so callers
            ' must test for Nothing.
            Return Nothing
        End If

    End Function
    Public Sub MultiSelect(ByVal multi As Boolean)
        lstElements.MultiSelect = multi
    End Sub
End Class
