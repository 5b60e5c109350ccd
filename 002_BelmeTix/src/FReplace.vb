''' <summary>
''' A find-and-replace dialog that does no searching itself: each button raises an event carrying
''' the current field values, and the owner does the text work. A status object passed to the
''' constructor fills the fields on Load. Cancel and Replace all take a fresh snapshot of the
''' fields, close the form, then raise CloseForm with that snapshot, so the owner can reopen the
''' dialog with the same values.
''' </summary>
Public Class FReplace
    Private Const DTXT_FIND As String = "Find"
    Private Const DTXT_REPLACE As String = "Replace"
    Private Const DTXT_FIND_NEXT As String = "Find next"
    Private Const DTXT_REPLACE_ALL As String = "Replace all"
    Private Const DTXT_FIND_MATCHCASE As String = "Match case"
    Private Const DTXT_CANCEL_NO_SHORTCUT As String = "Cancel"

    ''' <summary>
    ''' Holds the search text, replacement text and case flag so they survive from one dialog
    ''' instance to the next.
    ''' </summary>
    Public Class CReplaceStatus
        Public SearchText As String
        Public ReplaceText As String
        Public MatchCase As Boolean
    End Class
    Public Event FindNext(ByVal text As String, ByVal match_case As Boolean)
    Public Event Replace(ByVal text As String)
    Public Event ReplaceAll(ByVal toreplace As String, ByVal replace_text As String, ByVal match_case As Boolean)

    Public Event CloseForm(ByVal status As CReplaceStatus)

    Private mReplaceStatus As CReplaceStatus
    Public Property ReplaceStatus() As CReplaceStatus
        Get
            Return mReplaceStatus
        End Get
        Set(ByVal value As CReplaceStatus)
            mReplaceStatus = value
        End Set
    End Property

    ''' <summary>
    ''' The status may be Nothing, in which case Load leaves the fields at their designer values.
    ''' </summary>
    Public Sub New(ByVal status As CReplaceStatus)
        InitializeComponent()
        mReplaceStatus = status
    End Sub

    Private Sub FReplace_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadLanguage()
        If mReplaceStatus IsNot Nothing Then
            txtFind.Text = mReplaceStatus.SearchText
            txtReplace.Text = mReplaceStatus.ReplaceText
            chkMatchCase.Checked = mReplaceStatus.MatchCase
        End If
    End Sub

    Private Sub LoadLanguage()
        ' The title, the Replace label and the Replace button all read the same key, TXT_REPLACE.
        Text = FMain.Dictionary.GetText("TXT_REPLACE", DTXT_REPLACE)
        lblFind.Text = FMain.Dictionary.GetText("TXT_FIND", DTXT_FIND) & ":"
        lblReplace.Text = FMain.Dictionary.GetText("TXT_REPLACE", DTXT_REPLACE) & ":"
        chkMatchCase.Text = FMain.Dictionary.GetText("TXT_FIND_MATCHCASE", DTXT_FIND_MATCHCASE)
        btnFindNext.Text = FMain.Dictionary.GetText("TXT_FIND_NEXT", DTXT_FIND_NEXT)
        btnReplace.Text = FMain.Dictionary.GetText("TXT_REPLACE", DTXT_REPLACE)
        btnReplaceAll.Text = FMain.Dictionary.GetText("TXT_REPLACE_ALL", DTXT_REPLACE_ALL)
        btnCancel.Text = FMain.Dictionary.GetText("TXT_CANCEL_NO_SHORTCUT", DTXT_CANCEL_NO_SHORTCUT)
    End Sub

    Private Sub SetReplaceStatus()
        ' A new object is built each time, so a status instance passed in earlier is never
        ' modified.
        mReplaceStatus = New CReplaceStatus()
        mReplaceStatus.SearchText = txtFind.Text
        mReplaceStatus.ReplaceText = txtReplace.Text
        mReplaceStatus.MatchCase = chkMatchCase.Checked
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        SetReplaceStatus()
        Close()
        ' The snapshot was taken before Close, so handlers receive the values the fields held when
        ' the form closed.
        RaiseEvent CloseForm(mReplaceStatus)
    End Sub

    Private Sub btnFindNext_Click(sender As Object, e As EventArgs) Handles btnFindNext.Click
        RaiseEvent FindNext(txtFind.Text, chkMatchCase.Checked)
    End Sub

    Private Sub btnReplace_Click(sender As Object, e As EventArgs) Handles btnReplace.Click
        ' Only the replacement text is sent, so the handler must rely on the match found by an
        ' earlier FindNext.
        RaiseEvent Replace(txtReplace.Text)
    End Sub

    Private Sub btnReplaceAll_Click(sender As Object, e As EventArgs) Handles btnReplaceAll.Click
        RaiseEvent ReplaceAll(txtFind.Text, txtReplace.Text, chkMatchCase.Checked)
        SetReplaceStatus()
        Close()
        RaiseEvent CloseForm(mReplaceStatus)
    End Sub
End Class
