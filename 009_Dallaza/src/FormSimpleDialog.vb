Imports System.IO
Imports System.Resources

''' <summary>
''' The base dialog of the programs: an OK and a Cancel button under a separator line. Either
''' button calls OnAccepted with itself as sender; the dialog closes (DialogResult OK or Cancel)
''' unless the override sets e.Cancel. ResourceFile and ResourceName name the dialog's icon in a
''' .resources file beside the program.
''' </summary>
Public Class FormSimpleDialog
    Inherits Form

    Protected Friend WithEvents cmdOk As Button
    Protected Friend WithEvents cmdCancel As Button
    Protected Friend WithEvents grpSeparator As GroupBox

    Private mResourceFile As String = ""
    Private mResourceName As String = ""

    Public Class SimpleDialogEventArgs
        Inherits EventArgs
        ''' <summary>True keeps the dialog open.</summary>
        Public Property Cancel As Boolean
    End Class

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal language As String, ByVal okCancel As Boolean)
        Me.New()
        LoadLanguage(language, okCancel)
    End Sub

    Private Sub InitializeComponent()
        Me.cmdOk = New Button()
        Me.cmdCancel = New Button()
        Me.grpSeparator = New GroupBox()
        Me.SuspendLayout()
        Me.grpSeparator.Location = New Point(8, 146)
        Me.grpSeparator.Name = "grpSeparator"
        Me.grpSeparator.Size = New Size(349, 8)
        Me.grpSeparator.TabIndex = 0
        Me.grpSeparator.TabStop = False
        Me.grpSeparator.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.cmdOk.Location = New Point(201, 160)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New Size(75, 23)
        Me.cmdOk.TabIndex = 1
        Me.cmdOk.Text = "&Ok"
        Me.cmdOk.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.cmdCancel.Location = New Point(282, 160)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.ClientSize = New Size(365, 191)
        Me.Controls.Add(Me.grpSeparator)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.cmdCancel)
        Me.AcceptButton = Me.cmdOk
        Me.CancelButton = Me.cmdCancel
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormSimpleDialog"
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Called by both buttons (sender is the button). Set e.Cancel to keep the dialog open.
    ''' </summary>
    Protected Overridable Sub OnAccepted(ByVal sender As Object, ByVal e As SimpleDialogEventArgs)
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOk.Click, cmdCancel.Click
        Dim args As New SimpleDialogEventArgs
        OnAccepted(sender, args)
        If Not args.Cancel Then
            Me.DialogResult = If(sender Is cmdOk, DialogResult.OK, DialogResult.Cancel)
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The button texts from Language\language.ini beside the program: Ok and Cancel, or with
    ''' okCancel False Save &amp; Exit and Exit.
    ''' </summary>
    Public Sub LoadLanguage(ByVal language As String, ByVal okCancel As Boolean)
        Dim dict As New Dictionary.Dictionary(Application.StartupPath & "\Language\" & language & ".ini", language)
        If okCancel Then
            cmdOk.Text = dict.GetText("TXT_OK", "&Ok")
            cmdCancel.Text = dict.GetText("TXT_CANCEL", "&Cancel")
        Else
            cmdOk.Text = dict.GetText("TXT_SAVEEXIT", "&Save && Exit")
            cmdCancel.Text = dict.GetText("TXT_TABLE_EXIT", "&Exit")
        End If
    End Sub

    Public Property ResourceFile As String
        Get
            Return mResourceFile
        End Get
        Set(ByVal value As String)
            mResourceFile = value
            LoadIcon()
        End Set
    End Property

    Public Property ResourceName As String
        Get
            Return mResourceName
        End Get
        Set(ByVal value As String)
            mResourceName = value
            LoadIcon()
        End Set
    End Property

    ''' <summary>
    ''' Takes ResourceName (an Icon or a Bitmap) from ResourceFile in the program's folder as the
    ''' dialog's icon. Without the file the icon stays as it is.
    ''' </summary>
    Private Sub LoadIcon()
        If mResourceFile = "" OrElse mResourceName = "" Then Return
        Dim file As String = Path.Combine(Application.StartupPath, mResourceFile)
        If Not IO.File.Exists(file) Then Return
        Using rs As New ResourceSet(file)
            Dim obj As Object = rs.GetObject(mResourceName, True)
            If TypeOf obj Is Icon Then
                Me.Icon = CType(obj, Icon)
            ElseIf TypeOf obj Is Bitmap Then
                Me.Icon = Icon.FromHandle(CType(obj, Bitmap).GetHicon())
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Shows newCursor on the dialog and all its controls at once; returns the previous one.
    ''' </summary>
    Protected Function SetCursor(ByVal newCursor As Cursor) As Cursor
        Dim previous As Cursor = Me.Cursor
        RecursiveSetCursor(newCursor, Me)
        Me.Refresh()
        Application.DoEvents()
        Return previous
    End Function

    Private Sub RecursiveSetCursor(ByVal newCursor As Cursor, ByVal container As Control)
        container.Cursor = newCursor
        For Each c As Control In container.Controls
            RecursiveSetCursor(newCursor, c)
        Next
    End Sub

End Class
