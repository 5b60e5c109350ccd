#Region "--- Imports ---"
Imports System.Text.RegularExpressions, System.Text
Imports System, System.ComponentModel, System.Net, System.IO
Imports Microsoft.Win32
Imports System.Management
Imports Ionic.Zip
Imports Updater.Compression.Zip
#End Region

'------------------------------------------------------------------------------------------------------------------------------------
'------------------------------- Public Module with All Methods for Updating the Applications ---------------------------------------
'------------------------------------------------------------------------------------------------------------------------------------

Public Module UpdateManager

#Region "--- Variables ---"
    Private _applicationName As String = String.Empty
    Private _applicationVersion As String = String.Empty
    Private _applicationExe As String = String.Empty
    Private _versionFile As String = String.Empty
    Private _applicationFolder As String = String.Empty
    Private _backupFolder As String = String.Empty
    Private _backupExclude As String() = {}
#End Region

#Region "--- Properties ---"
    'Gets or sets the name of the application
    '------------------------------------------------------------------------
    Public Property ApplicationName() As String
        Get
            Return _applicationName
        End Get
        Set(ByVal value As String)
            _applicationName = value.Trim()
        End Set
    End Property

    'Gets or sets the current version of the application
    '------------------------------------------------------------------------
    Public Property ApplicationVersion() As String
        Get
            Return _applicationVersion
        End Get
        Set(ByVal value As String)
            _applicationVersion = value.Trim()
        End Set
    End Property

    'Gets or sets the current executable file of the application
    '------------------------------------------------------------------------
    'The name of the the executable file for the application to execute at the end of the update process
    Public Property ApplicationExe() As String
        Get
            Return _applicationExe
        End Get
        Set(ByVal value As String)
            _applicationExe = value
        End Set
    End Property

#Region "-- CLOUD --"

    'Returns the Cloud Server Link 
    '------------------------------------------------------------------------
    Public ReadOnly Property CLOUD_SERVER() As String
        Get
            Return "http://updates.example/"
        End Get
    End Property

    'Return the Cloud Application Folder (Where the Versions stored)
    '------------------------------------------------------------------------
    Public ReadOnly Property ApplicationFolder_Cloud() As String
        Get
            Return CLOUD_SERVER & "Updater/" & ApplicationName & "/"
        End Get
    End Property

    'Return the Cloud Version File (with the last version number) - Use for Validation
    '------------------------------------------------------------------------
    Public Property VersionFile() As String
        Get
            Return _versionFile
        End Get
        Set(ByVal value As String)
            _versionFile = value
        End Set
    End Property
#End Region

#Region "-- PC MODE --"

    'Gets or sets the location where the current version of the application resides
    '------------------------------------------------------------------------
    Public Property ApplicationFolder_PC() As String
        Get
            Return _applicationFolder
        End Get
        Set(ByVal value As String)
            _applicationFolder = value
        End Set
    End Property

#End Region

#Region "-- BACKUPS and File UPDATING --"

    'Gets or sets the folder that will contain download backups 
    '------------------------------------------------------------------------
    Public Property BackupsFolder() As String
        Get
            Return _backupFolder
        End Get
        Set(ByVal value As String)
            _backupFolder = value
        End Set
    End Property

    'Returns the Flag file that indicates the program is updating
    '------------------------------------------------------------------------
    Public ReadOnly Property FILE_UPDATING() As String
        Get
            Return Path.Combine(BackupsFolder, "UPDATING.tmp")
        End Get
    End Property

    'Gets or sets which files to exclude from the files to download
    '------------------------------------------------------------------------
    Public Property BackupExclude() As String()
        Get
            Return _backupExclude
        End Get
        Set(ByVal value As String())
            _backupExclude = value
        End Set
    End Property

#End Region

#End Region

#Region "--- Methods --  Base Update Info ---"

    'Initialize the Update Manager
    '------------------------------------------------------------------------------
    Public Sub Initialize()
        'Initialize the Version File
        If (VersionFile.Trim().Length = 0) Then VersionFile = ApplicationFolder_Cloud & "Versions.html"

        'Delete Backup Old files
        If (Directory.Exists(ApplicationFolder_PC)) Then
            For Each fileBAK As String In Directory.GetFiles(ApplicationFolder_PC, "*.upd_old")
                Try
                    File.Delete(fileBAK)
                Catch ex As Exception
                End Try
            Next
        End If

        'Delete temporary Updates from temp folder
        For Each fileUPD As String In Directory.GetFiles(Path.GetTempPath(), "Update_*.zip")
            Try
                File.Delete(fileUPD)
            Catch ex As Exception
            End Try
        Next
    End Sub

    'Return a WebProxy object from the User Profile (if Any)
    '---------------------------------------------------------------------
    Public Function getProxy() As WebProxy
        Dim objProxy As New WebProxy()

        Dim hasProxy As Boolean = False
        Dim regKey As RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", RegistryKeyPermissionCheck.ReadSubTree)
        Try
            If (regKey.GetValue("ProxyEnable") IsNot Nothing) Then
                If (regKey.GetValue("ProxyEnable").ToString() <> "0") Then
                    hasProxy = True
                End If
            End If
        Catch ex As Exception
        End Try
        If (hasProxy) Then
            Try
                If (regKey.GetValue("ProxyServer") IsNot Nothing) Then
                    Dim serverProxy As String = regKey.GetValue("ProxyServer").ToString()
                    If (Not (serverProxy.ToLower().StartsWith("http://") OrElse serverProxy.ToLower().StartsWith("https://"))) Then serverProxy = "http://" & serverProxy.Trim()
                    objProxy.Address = New Uri(serverProxy)
                    objProxy.UseDefaultCredentials = True
                End If
            Catch ex As Exception
            End Try
        End If
        regKey.Close()

        Return objProxy
    End Function

    'Test the connection to the server and returns TRUE/FALSE
    '-------------------------------------------------------------------------
    Public Function CheckServerConnection() As Boolean
        Dim connected As Boolean = False
        Dim request As HttpWebRequest = Nothing
        Try
            request = HttpWebRequest.Create(CLOUD_SERVER)
            request.Proxy = getProxy()
            request.Timeout = 2000
            Using response As HttpWebResponse = request.GetResponse()
                'If fail then an exception will be thrown here
                If (response.ContentLength <> 0) Then
                    connected = True
                End If
            End Using
        Catch ex As Exception
        End Try
        Return connected
    End Function

    'Parse the HTML Content and gets the Last Last Published Version
    '-------------------------------------------------------------------------
    Public Function getLastPublishVersion() As Version
        Dim maxVersion As New Version("0.0")
        Dim request As HttpWebRequest = HttpWebRequest.Create(ApplicationFolder_Cloud)
        request.Proxy = getProxy()
        request.Timeout = 2000
        Try
            Using response As HttpWebResponse = request.GetResponse()
                'If fail then an exception will be thrown here
                If (response.ContentLength <> 0) Then
                    Using rr As StreamReader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        Dim sourceCode As String = rr.ReadToEnd().Replace("""", "'").Trim()
                        If (sourceCode.Trim().Length > 0) Then
                            Dim allVersions As New List(Of Version)
                            '<a href='Updater/ABC_DEF/Update_2.0.zip'>
                            For Each item As Match In Regex.Matches(sourceCode, ".Updater." & ApplicationName & ".Update_\d{1,}[.]\d{1,}[.]zip", RegexOptions.IgnoreCase)
                                Dim file As String = item.Value.Trim()
                                Dim rv As Match = Regex.Match(file, "\d{1,}[.]\d{1,}")
                                Dim newVersion As New Version(rv.Value)
                                allVersions.Add(newVersion)
                            Next
                            maxVersion = getMaxVersion(allVersions)
                        End If
                        rr.Close()
                    End Using
                End If
            End Using
        Catch ex As Exception
        End Try
        Return maxVersion
    End Function

    'Get Max Version from the list
    '------------------------------------------------------------------------------
    Public Function getMaxVersion(ByVal list As List(Of Version)) As Version
        Dim maxVersion As New Version("0.0")
        For Each v As Version In list
            Dim d As Integer = v.Major - maxVersion.Major
            If (d > 0) Then
                maxVersion = v
            ElseIf (d = 0) Then
                If (v.Minor > maxVersion.Minor) Then maxVersion = v
            Else
                'Smaller version
            End If
        Next
        Return maxVersion
    End Function

    'Check if a New version is available from the Cloud Server
    '------------------------------------------------------------------------------
    Public Function CheckNewVersion() As Boolean
        Dim hasNewVersion As Boolean = False
        If (CheckServerConnection()) Then
            Dim request As HttpWebRequest = Nothing
            Try
                request = HttpWebRequest.Create(ApplicationFolder_Cloud)
                request.Proxy = getProxy()
                request.Timeout = 2000

                'Get Version from the Server
                Dim lastPublishVersion As Version = getLastPublishVersion()
                Dim thisVersion As New Version(_applicationVersion)
                If (Not lastPublishVersion.isEmpty AndAlso Not thisVersion.isEmpty) Then
                    Dim allv As New List(Of Version)
                    allv.Add(lastPublishVersion)
                    allv.Add(thisVersion)
                    'Get If Versions are Different
                    Dim newVer As Version = getMaxVersion(allv)
                    'if New available then different
                    hasNewVersion = Not newVer.Equals(thisVersion)
                Else
                    'Not a Valid Version Number
                End If
            Catch ex As Exception
            End Try
        Else
            'Not Connected to the Server
        End If
        Return hasNewVersion
    End Function

    'Checks if an Update is Already Running
    '------------------------------------------------------------------------------
    Public Function isUpdateRunning() As Boolean
        Return File.Exists(FILE_UPDATING)
    End Function

    'Parse the HTML Content and gets the File Name of the SETUP
    '-------------------------------------------------------------------------
    Public Function getSetupFile() As String
        Dim fileName As String = String.Empty
        If (CheckServerConnection()) Then
            Dim request As HttpWebRequest = Nothing
            Try
                request = HttpWebRequest.Create(ApplicationFolder_Cloud)
                request.Proxy = getProxy()
                request.Timeout = 2000
                Try
                    Using response As HttpWebResponse = request.GetResponse()
                        'If fail then an exception will be thrown here
                        If (response.ContentLength <> 0) Then
                            Using rr As StreamReader = New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                                Dim sourceCode As String = rr.ReadToEnd().Replace("""", "'").Trim()
                                If (sourceCode.Trim().Length > 0) Then
                                    If sourceCode.ToUpper().Contains(".EXE") AndAlso sourceCode.ToUpper().Contains(">SETUP") Then
                                        fileName = sourceCode.Substring(sourceCode.ToUpper().IndexOf(">SETUP") + 1)
                                        fileName = fileName.Substring(0, fileName.ToUpper().IndexOf(".EXE") + 4)
                                        fileName = ApplicationFolder_Cloud & fileName

                                    End If
                                End If
                                rr.Close()
                            End Using
                        End If
                    End Using
                Catch ex As Exception
                    fileName = String.Empty
                End Try
            Catch ex As Exception
            End Try
        Else
            'Not Connected to the Server
        End If
        Return fileName
    End Function

    'Return the VERSION FILE CONTENT from the Cloud Server or Empty String if Fail
    '-------------------------------------------------------------------------
    Public Function getVersionContent_HTML() As String
        Dim content As String = String.Empty
        Dim request As HttpWebRequest = Nothing
        Try
            request = CType(HttpWebRequest.Create(VersionFile), HttpWebRequest)
            request.Proxy = getProxy()
            request.Timeout = 2000
            Using response As HttpWebResponse = request.GetResponse()
                'If fail then an exception will be thrown here
                If (response.ContentLength <> 0) Then
                    Using rr As StreamReader = New StreamReader(response.GetResponseStream())
                        content = rr.ReadToEnd()
                        rr.Close()
                    End Using
                End If
            End Using
        Catch ex As Exception
        End Try
        Return content
    End Function

    'Get all installed Antivirus Software List 
    '------------------------------------------------------------------------------
    'Return a String array with a list of the Installed Antiviruses - Empty if not found
    Public Function getInstalledAntivirus() As String()
        Dim result As New List(Of String)
        Try
            Dim searcher As New ManagementObjectSearcher( _
                                                    "root\SecurityCenter" & IIf(My.Computer.Info.OSFullName.Contains("XP"), "", "2").ToString(), _
                                                    "SELECT * FROM AntiVirusProduct")
            For Each instance As ManagementObject In searcher.Get()
                result.Add(instance("displayName").ToString())
            Next
        Catch ex As Exception
            Debug.WriteLine("Updater-->getInstalledAntivirus-->Exception: " & ex.Message)
        End Try
        Return result.ToArray()
    End Function

#End Region

End Module

'------------------------------------------------------------------------------------------------------------------------------------
'------------------------------------------------------------------- Version CLASS ----------------------------------------------
'------------------------------------------------------------------------------------------------------------------------------------

Public Class Version

    'Fields
    Private _major As Integer = 0
    Private _minor As Integer = 0
    Private _tag As Object = Nothing

    'Gets or sets the major version
    '------------------------------------------------------------------------------
    Public Property Major() As Integer
        Get
            Return _major
        End Get
        Set(ByVal value As Integer)
            If (value < 0) Then value = 0
            _major = value
        End Set
    End Property

    'Gets or sets the minor version
    '------------------------------------------------------------------------------
    Public Property Minor() As Integer
        Get
            Return _minor
        End Get
        Set(ByVal value As Integer)
            If (value < 0) Then value = 0
            _minor = value
        End Set
    End Property

    'Gets or sets any object to use it as a tag or helper property
    '------------------------------------------------------------------------------
    Public Property Tag() As Object
        Get
            Return _tag
        End Get
        Set(ByVal value As Object)
            _tag = value
        End Set
    End Property

    'Constructor
    '------------------------------------------------------------------------------
    Public Sub New()
        _major = 0
        _minor = 0
    End Sub

    'Constructor with Parameters
    '------------------------------------------------------------------------------
    Public Sub New(ByVal version As String)
        Try
            Dim v() As String = version.Split(".")
            _major = CInt(v(0))
            _minor = CInt(v(1))
        Catch ex As Exception
        End Try
    End Sub

    'Check if the Version is 0.0
    '------------------------------------------------------------------------------
    Public Function isEmpty() As Boolean
        Return (_major = 0 AndAlso _minor = 0)
    End Function

    'Override ToString()
    '------------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        Return String.Format("{0}.{1}", _major, _minor)
    End Function

    'Override Equals()
    '------------------------------------------------------------------------------
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If (TypeOf obj Is Version) Then
            Dim other As Version = CType(obj, Version)
            Return (_major = other.Major AndAlso _minor = other.Minor)
        End If
        Return False
    End Function

End Class
