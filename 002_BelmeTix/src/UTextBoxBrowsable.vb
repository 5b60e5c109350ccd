''' <summary>
''' Combines a caption label, a path text box and a browse button for choosing an existing file
''' through the dialog CD. The properties pass straight through to those child controls and the
''' dialog's filter. Browsing starts in the folder of the current path, writes the chosen file back
''' into the text box and raises PathChanged. Typing in the box or setting FileName does not raise
''' the event.
''' </summary>
Public Class UTextBoxBrowsable
    Inherits System.Windows.Forms.UserControl

#Region "Constructor"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' This control has been developed to reduce UI code and faciliate
    ''' </summary>
    ''' <param name="label_text"></param>
    ''' <param name="browse_text"></param>
    ''' <param name="filter_text"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal label_text As String, ByVal browse_text As String, ByVal filter_text As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        lblPath.Text = label_text
        cmdBrowse.Text = browse_text
        ' Going through the property stores the filter on the dialog itself.
        Filter = filter_text

    End Sub

#End Region

#Region "Properties"

    Public Property Label() As String
        Get
            Return lblPath.Text
        End Get
        Set(ByVal Value As String)
            lblPath.Text = Value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return txtPath.Text
        End Get
        Set(ByVal Value As String)
            txtPath.Text = Value
        End Set
    End Property

    Public Property Filter() As String
        Get
            Return CD.Filter
        End Get
        Set(ByVal Value As String)
            CD.Filter = Value
        End Set
    End Property

    Public Property BrowseText() As String
        Get
            Return cmdBrowse.Text
        End Get
        Set(ByVal Value As String)
            cmdBrowse.Text = Value
        End Set
    End Property

#End Region

#Region "Methods"

    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowse.Click

        With CD
            .CheckFileExists = True
            .ShowReadOnly = True
            Try
                ' FileInfo throws on an empty or malformed path, so the dialog then opens in the
                ' application's startup folder instead.
                .InitialDirectory = New IO.FileInfo(txtPath.Text).DirectoryName
            Catch ex As Exception
                .InitialDirectory = Application.StartupPath
            End Try
            If .ShowDialog = DialogResult.OK Then
                ' FileInfo.ToString returns the path as it was passed in.
                txtPath.Text = New IO.FileInfo(.FileName).ToString
                ' activate event handler
                RaiseEvent PathChanged()
            End If
        End With

    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised only after the dialog closes with OK.
    ''' </summary>
    Public Event PathChanged()

#End Region

End Class
