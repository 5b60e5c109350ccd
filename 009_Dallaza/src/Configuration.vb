Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The programs' settings, saved with XmlSerializer as Configuration.xml beside the program (the
''' public read/write properties by name). A missing or unreadable file gives the defaults
''' below, so DeSerializeConfiguration never returns Nothing.
''' </summary>
<Serializable()>
Public Class Configuration

    Public Const LOG_FILENAME As String = "Dallaza.log"
    Public Shared LOG_FILE As String = Path.Combine(Application.StartupPath, LOG_FILENAME)

    ''' <summary>
    ''' Set once the administrator password has been given; kept for the run, never saved.
    ''' </summary>
    Public Shared Property IsAdministrator As Boolean = False

    Public Property DatabasePath As String = Path.Combine(Application.StartupPath, "data.mdb")
    Public Property FastLoadTreeView As Boolean = False
    Public Property Language As String = "English"
    Public Property Terminator As String = "CRLF"
    Public Property Log As Boolean = False
    Public Property EnumerateSetupSteps As Boolean = False
    Public Property ReadOnlyDbFieldsHidden As Boolean = False
    Public Property AutoUpdate As Boolean = False
    Public Property AdminPassword As String = ""
    Public Property ShowArchive As Boolean = True
    Public Property ShowPrint As Boolean = True
    Public Property ShowBasic As Boolean = True
    Public Property ShowSetup As Boolean = True
    Public Property ShowHeading As Boolean = True
    Public Property ShowAttachment As Boolean = True
    Public Property ShowCommunication As Boolean = True
    Public Property ShowDisplayFormats As Boolean = True
    Public Property SaveSetupDate As Boolean = False
    Public Property SplitterX As String = ""
    Public Property FtpSite As String = ""
    Public Property DizFileFolder As String = ""

    ''' <summary>
    ''' The OLE DB connection string of DatabasePath: the Jet 4.0 provider, or the ACE provider
    ''' when useJet is False.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal useJet As Boolean) As String
        Get
            If useJet Then
                Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DatabasePath
            End If
            Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & DatabasePath
        End Get
    End Property

    ''' <summary>
    ''' Reads config_file from the application folder (an absolute path is taken as it is).
    ''' </summary>
    Public Shared Function DeSerializeConfiguration(Optional config_file As String = "Configuration.xml") As Configuration
        Dim ser As XmlSerializer = New XmlSerializer(GetType(Configuration))
        Dim file As String = Path.Combine(Application.StartupPath, config_file)
        Try
            If IO.File.Exists(file) Then
                Using file_stream As New FileStream(file, FileMode.Open, FileAccess.Read)
                    Return DirectCast(ser.Deserialize(file_stream), Configuration)
                End Using
            End If
        Catch ex As Exception
        End Try
        Return New Configuration
    End Function

    ''' <summary>
    ''' FileMode.Create truncates an existing file. A failed save returns normally.
    ''' </summary>
    Public Sub SerializeConfiguration(Optional config_file As String = "Configuration.xml")
        Dim ser As XmlSerializer = New XmlSerializer(GetType(Configuration))
        Try
            Using file_stream As New FileStream(Path.Combine(Application.StartupPath, config_file), FileMode.Create)
                ser.Serialize(file_stream, Me)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends text to LOG_FILE. With onlyWhenLogOn the text is written only while Log is on
    ''' (the database commands); without it always (exceptions, database upgrades).
    ''' </summary>
    Public Sub InsertLog(ByVal text As String, ByVal onlyWhenLogOn As Boolean)
        If onlyWhenLogOn AndAlso Not Log Then
            Return
        End If
        Try
            File.AppendAllText(LOG_FILE, text)
        Catch ex As Exception
        End Try
    End Sub

End Class
