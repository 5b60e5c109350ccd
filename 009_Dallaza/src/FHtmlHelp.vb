' Shows an HTML page in an embedded browser and lets a link on it pick a value. The page loads
' from the URI given at construction, and once loading finishes each link gets an onclick handler.
' Clicking a link whose href ends in "insert" stores its value attribute in Selected; every link
' click closes the form, as does OK, leaving Selected unchanged otherwise.
Imports System.Windows.Forms

Public Class FHtmlHelp
    Private mUri As String
    Private mSelected As String = ""
    Public Sub New(ByVal title As String, ByVal uri As String)
        ' This call is required by the designer.
        Me.InitializeComponent()
        Me.Text = title
        mUri = uri
    End Sub
    Public Property Selected() As String
        Get
            Return mSelected
        End Get
        Set(ByVal value As String)
            mSelected = value
        End Set
    End Property
#Region " Pulsanti e click"
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOk.Click
        Me.Close()
    End Sub
#End Region

    Private Sub FHtmlHelp_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' An invalid URI throws here and is swallowed, so the form opens with an empty
            ' browser.
            wbrHelp.Url = New Uri(mUri)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LinkClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim link As HtmlElement = wbrHelp.Document.ActiveElement
        ' Only the last segment after splitting on "/" is compared, ignoring case, e.g.
        ' ".../help/Insert" qualifies.
        Dim name() As String = link.GetAttribute("href").Split("/"c)
        If name.Length > 0 Then
            If name(name.Length - 1).ToLower = "insert" Then
                Dim val As String = link.GetAttribute("value")
                mSelected = val
            End If
        End If
        Me.Close()
    End Sub

    Private Sub wbrHelp_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles wbrHelp.DocumentCompleted
        Dim links As HtmlElementCollection = wbrHelp.Document.Links
        ' Handlers are attached anew on every DocumentCompleted, so links on each loaded page
        ' respond.
        For Each link As HtmlElement In links
            link.AttachEventHandler("onclick", AddressOf LinkClicked)
        Next
    End Sub
End Class
