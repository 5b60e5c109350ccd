' A modal dialog that asks for one masked line of text. The constructor fills the caption, the
' prompt and the starting text. Execute shows the dialog and returns whether the OK button
' accepted it, and Value then gives the typed text.
Imports Dallaza.FormSimpleDialog

Public Class FText

    Private mInputValue As String
    Private mEnter As Boolean

    Public Sub New(ByVal title As String, ByVal lbl As String, ByVal value As String)
        Me.InitializeComponent()
        Me.Text = title
        Me.lblTitle.Text = lbl
        Me.txtInput.Text = value
    End Sub

    Public Function Execute() As Boolean

        ShowDialog()

        Return mEnter
    End Function

    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As SimpleDialogEventArgs)

        ' Only the OK button counts as confirmation; any other sender makes Execute return False.
        If sender Is Me.cmdOk Then
            mEnter = True
            mInputValue = Me.txtInput.Text
        Else
            mEnter = False
        End If

    End Sub

    ''' <summary>
    ''' Reads the text box directly, so the result does not depend on which button closed the
    ''' dialog.
    ''' </summary>
    Public Function Value() As String
        Return Me.txtInput.Text
    End Function

    '''------------------------------------------------------------------------------------
    ''' <summary>
    ''' set the form for inserting the password
    ''' </summary>
    '''------------------------------------------------------------------------------------
    Private Sub FText_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'put the scrambling char
        Me.txtInput.PasswordChar = ChrW(&H25CF)

        ' Focus goes to the input on load so the user can start typing at once.
        Me.txtInput.Focus()
    End Sub

End Class
