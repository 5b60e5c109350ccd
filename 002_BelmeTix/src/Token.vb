' Wraps a single TOKENHELP record that is passed in through the constructor and exposed read-only
' through Help. The nested classes are plain field holders. The path constants are relative to the
' Tokens folder, and formatting TOKENS_XML_FILE_VER with the default version 100 gives
' Tokens\Tokens100.xml.
Imports System.Xml

Public Class Token

    Public Class XSLSTYLE

        Public Name As String
        Public Value As String

    End Class

    Public Class TOKENHELP

        Public Name As String
        Public Insert As String
        Public InsertIndex As Integer
        Public InsertData As String
        Public Help As String
        Public Style As String

    End Class


    Public Const TOKENS_FOLDER As String = "Tokens"
    Public Const TOKENS_XML_FILE As String = TOKENS_FOLDER & "\Tokens.xml"
    Public Const TOKENS_XML_FILE_VER As String = TOKENS_FOLDER & "\Tokens{0}.xml"
    Public Const TOKENS_DEFAULT_VERSION As Integer = 100

    Private m_Help As TOKENHELP

    Public Sub New(ByVal help As TOKENHELP)

        m_Help = help

    End Sub


    Public ReadOnly Property Help() As TOKENHELP
        Get
            Return m_Help
        End Get
    End Property


End Class
