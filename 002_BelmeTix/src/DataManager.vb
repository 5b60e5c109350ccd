' Wraps an OLE DB connection to the application's database and runs SQL text on it, usually
' through one shared instance that getSingletonDataManager creates lazily and keeps while the
' shared flag is True. Each Execute method first appends the SQL to the log through a freshly
' deserialized Configuration, then runs it on the private connection. Failures are reported
' through the shared DBErrorMessage instead of being thrown. Close, Dispose and ReconnectDb clear
' the flag so that the next singleton request builds a new instance. Shared helpers also list the
' registered OLE DB providers and compact a Jet database file.
Option Strict On

Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.ComponentModel.Design

Public Class DataManager
    Inherits Component

    Public Shared DM As DataManager
    ''' <summary>
    ''' True once the shared instance has opened its connection; while it is False,
    ''' getSingletonDataManager builds a new instance.
    ''' </summary>
    Private Shared flag As Boolean
    Private Shared ok As Boolean
    ''' <summary>
    ''' Connection that every Execute method runs on; it is separate from the designer's
    ''' DBConnection, which only holds the connection string.
    ''' </summary>
    Private cnn As OleDbConnection

    Public Shared DBErrorMessage As String

    Public Shared AvailableOleDbProviders As List(Of String)
    Public Shared JetOleDbProviderAvailable As Boolean
    Public Shared AceOleDbProviderAvailable As Boolean
    Public Shared UseJetOleDbProvider As Boolean = True


    Public Sub New(ByVal Container As IContainer)
        MyClass.New()
        Container.Add(Me)
    End Sub 'New

    Public Sub New()
        MyBase.New()
        Dim conf As New Configuration
        'This call is required by the Component Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        'Connessione al DB
        conf = Configuration.DeSerializeConfiguration()
        ' ConnectionString writes into DBConnection, so InitializeComponent must have created it
        ' first; the string comes from the Configuration default indexer given
        ' UseJetOleDbProvider.
        Me.ConnectionString = conf(DataManager.UseJetOleDbProvider)
        cnn = New OleDbConnection(Me.ConnectionString)
        ' An open failure is swallowed and only recorded in ok, which getSingletonDataManager
        ' checks right after construction.
        Try
            cnn.Open()
            ok = True
        Catch ex As Exception
            ok = False
        End Try


    End Sub 'New

    ''' <summary>
    ''' Opens without a Try, so a failure throws; it sets neither ok nor flag, so this instance
    ''' stays separate from the shared one.
    ''' </summary>
    Public Sub New(ByVal dblocation As String)
        MyBase.New()
        InitializeComponent()
        Dim conf As New Configuration
        conf.DatabasePath = dblocation
        Dim connString As String = conf(True)
        Me.ConnectionString = connString
        cnn = New OleDbConnection(connString)
        cnn.Open()
    End Sub 'New

    Friend WithEvents DBConnection As OleDbConnection
#Region " Component Designer generated code "
    'Required by the Component Designer
    Private components As System.ComponentModel.Container

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DBConnection = New System.Data.OleDb.OleDbConnection()
    End Sub

#End Region

    Public Property ConnectionString() As String
        Get
            Return DBConnection.ConnectionString
        End Get
        Set(ByVal Value As String)
            DBConnection.ConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns an open reader, or Nothing with DBErrorMessage set on an OleDbException; other
    ''' exception types propagate. Callers close the reader themselves.
    ''' </summary>
    Public Function ExecuteQuery(ByVal cmdText As String) As OleDbDataReader
        Dim cmd As New OleDbCommand(cmdText, cnn)
        Dim rdr As OleDbDataReader = Nothing
        DBErrorMessage = ""
        Try
            Dim conf As Configuration = Configuration.DeSerializeConfiguration()
            conf.InsertLog(cmdText, True)
            conf.InsertLog(vbNewLine, True)
        Catch ex As Exception

        End Try
        Try
            rdr = cmd.ExecuteReader()
        Catch ex As OleDb.OleDbException
            DBErrorMessage = ex.Message
        End Try
        Return rdr
    End Function

    ''' <summary>
    ''' Doubles each apostrophe for a single-quoted SQL literal. For "O'Neil" the first pass finds
    ''' the quote at 1, appends "O''" and resumes at 2; the next finds none and appends "Neil",
    ''' giving "O''Neil". An empty string returns an empty string.
    ''' </summary>
    Function FormatSQL(ByVal StrFieldVal As String) As String
        Dim nCnt As Integer
        Dim nCntAp As Integer
        Dim StrOut As String = ""
        nCnt = StrFieldVal.Length() - 1
        For nCntAp = 0 To nCnt
            Dim nApostrophe As Integer = StrFieldVal.IndexOf("'", nCntAp)
            If nApostrophe >= 0 Then
                StrOut &= (StrFieldVal.Substring(nCntAp, nApostrophe - nCntAp + 1) & "'")
                nCntAp = nApostrophe
            Else
                StrOut &= (StrFieldVal.Substring(nCntAp, StrFieldVal.Length - nCntAp))
                nCntAp = StrFieldVal.Length
            End If
        Next
        Return StrOut
    End Function

    ''' <summary>
    ''' Turns the first comma after position 0 in the current-culture text into a dot, so 3,5
    ''' becomes "3.5"; text without a comma is returned unchanged.
    ''' </summary>
    Function FormatNumberSQL(ByVal SngFieldVal As Single) As String
        Dim nCnt As Integer
        Dim StrOut As String = ""
        StrOut = SngFieldVal.ToString()
        nCnt = SngFieldVal.ToString().IndexOf(",", 1)
        If nCnt >= 0 Then
            StrOut = StrOut.Substring(0, nCnt) + "." + StrOut.Substring(nCnt + 1)
        End If
        Return StrOut
    End Function

    ''' <summary>
    ''' True only when at least one row was affected, so a statement that matches no rows returns
    ''' False while DBErrorMessage stays empty.
    ''' </summary>
    Public Function ExecuteCommand(ByVal cmdText As String) As Boolean
        Dim cmd As New OleDbCommand(cmdText, cnn)
        Dim affctrow As Integer
        DBErrorMessage = ""
        Try
            Dim conf As Configuration = Configuration.DeSerializeConfiguration()
            conf.InsertLog(cmdText, True)
            conf.InsertLog(vbNewLine, True)
        Catch ex As Exception

        End Try
        Try
            affctrow = cmd.ExecuteNonQuery()
        Catch ex As Exception
            DBErrorMessage = ex.Message
            Return False
        End Try
        Return (affctrow > 0)
    End Function

    ''' <summary>
    ''' If the connection fails to open, it returns Nothing and leaves flag False, so the next call
    ''' tries again.
    ''' </summary>
    Friend Shared Function getSingletonDataManager() As DataManager
        If Not flag Then
            DM = New DataManager
            If ok Then
                flag = True
            Else
                DM = Nothing
            End If
        End If
        Return DM
    End Function 'getSingletonDataManager

    ''' <summary>
    ''' With no live instance it just returns DM, which may be Nothing or a closed instance;
    ''' otherwise it rebuilds, picking up a changed configuration.
    ''' </summary>
    Friend Shared Function ReconnectDb() As DataManager
        If Not flag Then
            Return DM
        End If
        DM.cnn.Close()
        DM = Nothing
        flag = False
        Return getSingletonDataManager()
    End Function

    ''' <summary>
    ''' Returns Nothing both on an exception, with DBErrorMessage set, and when the query yields no
    ''' row.
    ''' </summary>
    Public Function ExecuteScalar(ByVal cmdText As String) As Object
        Dim cmd As New OleDbCommand(cmdText, cnn)
        Dim retobj As Object
        DBErrorMessage = ""

        Try
            Dim conf As Configuration = Configuration.DeSerializeConfiguration()
            conf.InsertLog(cmdText, True)
            conf.InsertLog(vbNewLine, True)
        Catch ex As Exception

        End Try
        Try
            retobj = cmd.ExecuteScalar()
        Catch ex As Exception
            DBErrorMessage = ex.Message
            Return Nothing
        End Try
        Return retobj
    End Function

    ''' <summary>
    ''' DM keeps pointing at this closed instance until the next getSingletonDataManager call
    ''' replaces it.
    ''' </summary>
    Public Sub Close()
        cnn.Close()
        If Me Is DM Then flag = False
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            cnn.Close()
            If Me Is DM Then flag = False
        Catch ex As Exception
        Finally
            ' flag is cleared for the shared instance even when closing the connection throws.
            If Me Is DM Then flag = False
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Public Function Connection() As OleDbConnection
        Return cnn
    End Function


    ''' <summary>
    ''' Reads every HKEY_CLASSES_ROOT\CLSID entry that has an OLE DB PROVIDER subkey and uses its
    ''' default value as the name. This method only sets the two flags to True and never resets
    ''' them. A name containing both "JET 4.0" and "ACCESS" sets only the Jet flag.
    ''' </summary>
    Public Shared Sub LoadAvailableOleDbProviders()
        AvailableOleDbProviders = New List(Of String)
        Dim openRegistry As Microsoft.Win32.RegistryKey = Nothing
        Dim testRegistry As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' Questo pezzo di codice recupera tutti i providers installati sul computer
            openRegistry = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("CLSID")
            For Each itemName As String In openRegistry.GetSubKeyNames()
                Dim openItem As Microsoft.Win32.RegistryKey = openRegistry.OpenSubKey(itemName, False)
                Try
                    testRegistry = openItem.OpenSubKey("OLE DB PROVIDER", False)
                    If (testRegistry Is Nothing) = False Then
                        Dim providerName As String = CStr(testRegistry.GetValue(""))
                        AvailableOleDbProviders.Add(providerName)
                        testRegistry.Close()
                        If (providerName.ToUpper(Globalization.CultureInfo.InvariantCulture).IndexOf("JET 4.0") >= 0) Then
                            JetOleDbProviderAvailable = True
                        ElseIf (providerName.ToUpper(Globalization.CultureInfo.InvariantCulture).IndexOf("ACCESS") >= 0) Then
                            AceOleDbProviderAvailable = True
                        End If
                    End If
                Catch ex As Exception

                End Try
                openItem.Close()
            Next
        Catch ex As Exception

        Finally
            If (openRegistry Is Nothing) = False Then openRegistry.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Always uses the Jet 4.0 provider, whatever UseJetOleDbProvider says; any exception yields
    ''' False.
    ''' </summary>
    Public Shared Function CompactDb(ByVal dbtocompact As String, ByVal compacteddb As String) As Boolean
        Try
            'mdb connection string
            Dim oJro As JRO.JetEngine
            oJro = New JRO.JetEngine()
            'Note the difference between JET 4.0 to 3.51 is only 
            'on Jet OLEDB:Engine Type=5 for JET 4.0  and 4 for JET 3.5
            oJro.CompactDatabase("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbtocompact, "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & compacteddb & ";Jet OLEDB:Engine" & " Type=5")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class 'DataManager
