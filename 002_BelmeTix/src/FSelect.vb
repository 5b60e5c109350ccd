' A modal pick-one dialog built on Dallaza.FormSimpleDialog. The constructor stores the title,
' label, choices and initial choice. Load fills the combo box, and Selection shows the dialog and
' returns mSelected. OnAccepted writes back the combo text for cmdOk and an empty string for any
' other sender, so callers see "" as a cancel.
Imports System.Globalization

Public Class FSelect
    Inherits Dallaza.FormSimpleDialog

    Private mLanguage As String
    Private mTitle As String
    Private mLabel As String
    Private mSelections As String()
    Private mSelected As String

    Public Sub New(ByVal lang As String, ByVal title As String, ByVal label As String, ByVal sels As String(), ByVal selected As String)
        MyBase.New(lang, False)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mLanguage = lang
        mTitle = title
        mLabel = label
        mSelections = sels
        mSelected = selected
    End Sub

    Private Sub FSelect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text = mTitle
        lblTitle.Text = mLabel

        Dim selIndex As Integer = -1

        For Each s As String In mSelections
            cboSelections.Items.Add(s)

            ' Matching ignores case under the invariant culture, and the last match wins. For
            ' example, choices {"en","EN"} with "en" selected pick index 1. With no match, index 0
            ' is chosen.
            If s.ToUpper(CultureInfo.InvariantCulture) = mSelected.ToUpper(CultureInfo.InvariantCulture) Then
                selIndex = cboSelections.Items.Count - 1
            End If
        Next

        If selIndex >= 0 Then
            cboSelections.SelectedIndex = selIndex
        Else
            cboSelections.SelectedIndex = 0
        End If
    End Sub

    Public Function Selection() As String
        Me.ShowDialog()
        Return mSelected
    End Function

    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is cmdOk Then
            mSelected = cboSelections.Text
        Else
            mSelected = ""
        End If
    End Sub
End Class
