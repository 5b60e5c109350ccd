''' <summary>
''' A modal find dialog. The caller sets SearchText, Up and MatchCase, then calls Execute, which
''' blocks in ShowDialog and returns mOk once the form closes. Up and MatchCase read and write the
''' radio button and check box directly, so they still hold the user's choice after the dialog
''' closes. SearchText is taken from the text box only when Find is pressed with non-empty text.
''' Captions come from FMain.Dictionary, with English fallbacks.
''' </summary>
Public Class FSearch
    Private Const DTXT_FIND As String = "Find"
    Private Const DTXT_FIND_DIRECTION As String = "Direction"
    Private Const DTXT_FIND_MATCHCASE As String = "Match case"
    Private Const DTXT_FIND_UP As String = "Up"
    Private Const DTXT_FIND_DOWN As String = "Down"
    Private Const DTXT_CANCEL_NO_SHORTCUT As String = "Cancel"

    Private mSearchText As String
    ''' <summary>
    ''' This is the value Execute returns. It stays False unless Find is pressed with non-empty
    ''' text, so closing the window any other way reports a cancel.
    ''' </summary>
    Private mOk As Boolean = False

    Public Property SearchText() As String
        Get
            Return mSearchText
        End Get
        Set(ByVal value As String)
            mSearchText = value
        End Set
    End Property

    Public Property Up() As Boolean
        Get
            Return radUp.Checked
        End Get
        Set(ByVal value As Boolean)
            radUp.Checked = value
        End Set
    End Property

    Public Property MatchCase() As Boolean
        Get
            Return chkMatchCase.Checked
        End Get
        Set(ByVal value As Boolean)
            chkMatchCase.Checked = value
        End Set
    End Property

    Private Sub FSearch_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LoadLanguage()
    End Sub

    Private Sub LoadLanguage()
        ' Each GetText call passes a dictionary key and an English fallback constant. lblFind
        ' reuses the Find text with a colon appended.
        Me.Text = FMain.Dictionary.GetText("TXT_FIND", DTXT_FIND)
        lblFind.Text = FMain.Dictionary.GetText("TXT_FIND", DTXT_FIND) & ":"

        grpDirection.Text = FMain.Dictionary.GetText("TXT_FIND_DIRECTION", DTXT_FIND_DIRECTION)
        radUp.Text = FMain.Dictionary.GetText("TXT_FIND_UP", DTXT_FIND_UP)
        radDown.Text = FMain.Dictionary.GetText("TXT_FIND_DOWN", DTXT_FIND_DOWN)
        chkMatchCase.Text = FMain.Dictionary.GetText("TXT_FIND_MATCHCASE", DTXT_FIND_MATCHCASE)
        btnFind.Text = FMain.Dictionary.GetText("TXT_FIND", DTXT_FIND)
        btnCancel.Text = FMain.Dictionary.GetText("TXT_CANCEL_NO_SHORTCUT", DTXT_CANCEL_NO_SHORTCUT)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        mOk = False
        Me.Close()
    End Sub

    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFind.Click
        ' Empty text counts as a cancel. mOk becomes False and mSearchText keeps its previous
        ' value.
        If Not txtFind.Text = "" Then
            mOk = True
            mSearchText = txtFind.Text
        Else
            mOk = False
        End If

        Me.Close()
    End Sub

    Public Function Execute() As Boolean
        ' ShowDialog returns only after a click handler or the close box has closed the form, so
        ' mOk is read after the user's choice.
        Me.ShowDialog()
        Return mOk
    End Function

    Private Sub FSearch_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Selecting the whole text on Shown lets the user type over the previous search straight
        ' away.
        txtFind.SelectionStart = 0
        txtFind.SelectionLength = txtFind.Text.Length

        txtFind.Focus()
    End Sub
End Class
