' Drives all available database upgrades against one database and holds them as a collection of
' Upgrade objects. Process scans the SQL folder, sorts the Upgrade_ scripts by the version in
' their names and runs each one through Upgrade.Process with ignore_check set, so a Check_ probe,
' or else the stored version, decides. Then each Force_ script runs with force set. Finally
' UpdateDBVersion writes the application's product version into the VERSION table. The DataManager
' given to the constructor, or the singleton when there is none, is used throughout.
Imports System.Data.OleDb
Public Class Upgrades

    Inherits System.Collections.CollectionBase

#Region "declarations"
    Private mDbPath As String
    Private mConfig As Configuration
    ''' <summary>
    ''' Nothing when the two-argument constructor is used; Upgrade.Process and UpdateDBVersion then
    ''' fall back to the singleton DataManager.
    ''' </summary>
    Private mDataManager As DataManager
#End Region

#Region "Properties"
    Default Public Property Item(ByVal Index As Integer) As Upgrade
        Get
            Return CType(Me.InnerList.Item(Index), Upgrade)
        End Get
        Set(ByVal Value As Upgrade)
            Me.InnerList.Item(Index) = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds an Upgrade that shares this collection's path and configuration; it is only stored,
    ''' not processed.
    ''' </summary>
    Sub Add(ByVal Name As String)
        Dim u As New Upgrade(mDbPath, mConfig)
        u.Name = Name
        Me.InnerList.Add(u)
        u = Nothing
    End Sub
#End Region

#Region "Constructors"
    Sub New(ByVal dbpath As String, conf As Configuration)
        mDbPath = dbpath
        mConfig = conf
    End Sub

    Sub New(ByVal dbpath As String, conf As Configuration, dm As DataManager)
        mDbPath = dbpath
        mConfig = conf
        mDataManager = dm
    End Sub
#End Region

#Region "Private Methods"
    Public Sub Process(Optional ByVal generate_exception As Boolean = False)
        Dim di As New System.IO.DirectoryInfo(Application.StartupPath & "\SQL")
        ' Scripts run in ascending version order taken from their names.
        Dim fis As System.IO.FileInfo() = di.GetFiles("Upgrade_*.sql")
        ' Names whose version does not parse count as 0.0 and sort first.
        Array.Sort(fis, Function(a As System.IO.FileInfo, b As System.IO.FileInfo) UpgradeVersion(a).CompareTo(UpgradeVersion(b)))
        Dim fi As System.IO.FileInfo
        Dim u As Upgrade
        ' Earlier entries are dropped, so the list holds only the upgrades found in this run.
        Me.Clear()
        For Each fi In fis
            u = New Upgrade(mDbPath, mConfig)
            ' "Upgrade_" is 8 characters. A dot at index 15 means a 7-character version, as in
            ' Upgrade_1.02.03.sql giving "1.02.03"; otherwise 8 characters, as in
            ' Upgrade_10.02.03.sql giving "10.02.03".
            If fi.Name.Substring(15, 1) = "." Then
                u.Name = fi.Name.Substring(8, 7)
            Else
                u.Name = fi.Name.Substring(8, 8)
            End If
            Me.InnerList.Add(u)
            u.Process(True, mDataManager, generate_exception)
        Next fi

        ' "Force_" is 6 characters, so a dot at index 13 marks a 7-character version. Force
        ' scripts run in the order GetFiles returns them and are not added to the list.
        Dim fis_force As System.IO.FileInfo() = di.GetFiles("Force_*.sql")
        For Each fi In fis_force
            u = New Upgrade(mDbPath, mConfig)
            If fi.Name.Substring(13, 1) = "." Then
                u.Name = fi.Name.Substring(6, 7)
            Else
                u.Name = fi.Name.Substring(6, 8)
            End If
            u.Process(True, mDataManager, generate_exception, True)
        Next

        u = Nothing
        fi = Nothing
        di = Nothing
        UpdateDBVersion()
    End Sub

    ''' <summary>
    ''' Strips the extension and the 8-character "Upgrade_" prefix before parsing; a name that fails
    ''' to parse yields 0.0.
    ''' </summary>
    Private Shared Function UpgradeVersion(ByVal fi As System.IO.FileInfo) As System.Version
        Dim v As System.Version = Nothing
        System.Version.TryParse(System.IO.Path.GetFileNameWithoutExtension(fi.Name).Substring(8), v)
        If v Is Nothing Then v = New System.Version()
        Return v
    End Function

    Private Sub UpdateDBVersion()
        Dim m_DB As DataManager
        If mDataManager Is Nothing Then
            m_DB = DataManager.getSingletonDataManager()
        Else
            m_DB = mDataManager
        End If
        Dim version As New System.Version(Application.ProductVersion)
        Dim version_str As String = IIf(version.Major < 10, Format(version.Major, "0"), Format(version.Major.ToString(), "00")) & "." & Format(version.Minor, "00") & "." & Format(version.Build, "00")
        Dim squery As String = "SELECT * FROM VERSION"
        Dim moleReader As OleDbDataReader = m_DB.ExecuteQuery(squery)
        Dim table_version As String
        Dim table_id As String
        ' Only the first row is used; its ID targets the UPDATE.
        If Not moleReader Is Nothing AndAlso moleReader.Read Then
            table_version = moleReader("ST_VERSION").ToString()
            table_id = moleReader("ID").ToString()
            moleReader.Close()
            ' Only raises the stored version, never lowers it. The comparison is by version number.
            Dim stored_version As System.Version = Nothing
            System.Version.TryParse(table_version, stored_version)
            ' Example: stored "1.10.00" against application "1.09.00" parses as 1.10 > 1.9, so
            ' nothing is written, although a text comparison would rank "1.10.00" lower.
            If (stored_version IsNot Nothing AndAlso stored_version < New System.Version(version_str)) OrElse (stored_version Is Nothing AndAlso table_version < version_str) Then
                mConfig.InsertLog("UPDATE DB VERSION FROM '" & table_version & "' TO '" & version_str & "'" & ControlChars.NewLine, False)
                squery = "UPDATE VERSION SET ST_VERSION = '" & version_str & "' WHERE ID = " & table_id
                m_DB.ExecuteCommand(squery)
            End If
        Else
            If Not moleReader Is Nothing Then moleReader.Close()
            ' An empty VERSION table, or no reader at all, leads to inserting a first row with the
            ' current version.
            squery = "INSERT INTO VERSION(ST_VERSION) VALUES('" & version_str & "')"
            m_DB.ExecuteCommand(squery)
        End If
    End Sub
#End Region

End Class
