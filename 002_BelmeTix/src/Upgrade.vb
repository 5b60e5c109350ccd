' Applies one named database upgrade from SQL script files in the SQL folder under the
' application's startup path, one statement per line. Process picks a route: with force it runs
' the Force_ script once VERSION yields a row; otherwise the lines of a Check_ script act as
' probes, and the first one that fails triggers the upgrade; with no Check_ file and ignore_check
' set, Name is compared with the stored ST_VERSION. ProcessUpgrade asks the user, backs up the
' database file through OldDbBackup, then runs each Upgrade_ line. The shared SavedOldDb flag
' limits the backup to one per process; declining or a failed backup either throws
' UpgradeException or ends the program.
Imports System.Data.OleDb
Public Class Upgrade

#Region "Declarations"
    ''' <summary>
    ''' Path of the database file on disk; only OldDbBackup reads it, as the source of the backup
    ''' copy.
    ''' </summary>
    Private mDbPath As String
    ''' <summary>
    ''' Shared by every Upgrade instance, so after the first successful backup, later upgrades in
    ''' the same process skip copying.
    ''' </summary>
    Public Shared SavedOldDb As Boolean = False
    ''' <summary>
    ''' Full path of the latest backup copy written by OldDbBackup, shared across instances.
    ''' </summary>
    Public Shared SavedDb As String = """"
    Dim m_Name As String
    Private mConfig As Configuration
#End Region

#Region "Properties"
    ''' <summary>
    ''' Version label that selects the Check_, Force_ and Upgrade_ script files and is compared with
    ''' ST_VERSION; it must be set before Process, since every script path is built from it.
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
#End Region

#Region "Constructors"
    Sub New(ByVal dbpath As String, conf As Configuration)
        mDbPath = dbpath
        mConfig = conf
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' With force, only the Force_ file is considered and generate_exception is not passed on.
    ''' Otherwise a Check_ file takes priority, and ignore_check matters only when it is missing;
    ''' with neither, nothing runs.
    ''' </summary>
    Public Sub Process(Optional ByVal ignore_check As Boolean = False, Optional ByVal dm As DataManager = Nothing, Optional ByVal generate_exception As Boolean = False, Optional ByVal force As Boolean = False)

        Dim m_UpgradeToDo As System.IO.FileInfo
        Dim m_Reader As System.IO.StreamReader
        Dim mQuery As String
        Dim moleReader As OleDbDataReader
        Dim m_DB As DataManager
        ' The caller's DataManager, when given, lets Upgrades run every upgrade on the connection
        ' it was built with; otherwise the singleton is used.
        If Not dm Is Nothing Then
            m_DB = dm
        Else
            m_DB = DataManager.getSingletonDataManager()
        End If
        If force Then
            m_UpgradeToDo = New System.IO.FileInfo(Application.StartupPath & "\SQL\Force_" & Name & ".sql")
            If m_UpgradeToDo.Exists Then
                Dim db_version As String
                Dim CheckVersion As String = "SELECT ST_VERSION FROM VERSION"
                moleReader = m_DB.ExecuteQuery(CheckVersion)
                If Not moleReader Is Nothing Then
                    If moleReader.Read Then
                        db_version = moleReader("ST_VERSION").ToString()
                        ' Because force is True on this branch, the forced script runs whenever
                        ' VERSION yields a row, whatever db_version holds.
                        If Name <= db_version OrElse force Then
                            ProcessUpgradeForced(m_DB)
                        End If
                    End If
                End If
                ' The reader is closed whether or not a row was read.
                If Not moleReader Is Nothing Then
                    moleReader.Close()
                End If
            End If
        Else
            m_UpgradeToDo = New System.IO.FileInfo(Application.StartupPath & "\SQL\Check_" & Name & ".sql")
            If m_UpgradeToDo.Exists Then
                m_Reader = m_UpgradeToDo.OpenText()
                ' In VB a Nothing string equals "", so the loop stops at end of file or at the
                ' first blank line, and any lines after a blank one are never probed.
                Do
                    mQuery = m_Reader.ReadLine()
                    If mQuery <> "" Then
                        Try
                            ' ProcessUpgrade runs at most once per file, on the first line that
                            ' throws.
                            moleReader = m_DB.ExecuteQuery(mQuery)
                            ' If ExecuteQuery returns Nothing instead of throwing, this Close
                            ' raises, and the Catch treats that too as a failed probe.
                            moleReader.Close()
                        Catch ex As Exception
                            'We do not need to care because the query failed.
                            'This is the assumption of the check: if a fiels does not exist, the query failes
                            'so process the upgrade (see the If because in case of a check it does not raise 
                            'a proper exception.
                            ProcessUpgrade(m_DB, generate_exception)
                            Exit Do
                        End Try
                    End If
                Loop Until mQuery = ""
                ' Reached after normal loop end and after Exit Do alike, so the script file is
                ' always released.
                m_Reader.Close()
            ElseIf ignore_check Then
                Dim db_version As String
                Dim CheckVersion As String = "SELECT ST_VERSION FROM VERSION"
                moleReader = m_DB.ExecuteQuery(CheckVersion)
                If Not moleReader Is Nothing Then
                    If moleReader.Read Then
                        db_version = moleReader("ST_VERSION").ToString()
                        Dim name_v As System.Version = Nothing
                        Dim db_v As System.Version = Nothing
                        ' Versions are compared by number where both parse, else as text.
                        If (System.Version.TryParse(Name, name_v) AndAlso System.Version.TryParse(db_version, db_v) AndAlso name_v > db_v) OrElse (db_v Is Nothing AndAlso Name > db_version) OrElse force Then
                            ' ProcessUpgrade does nothing unless the matching Upgrade_ file
                            ' exists.
                            ProcessUpgrade(m_DB, generate_exception)
                        End If
                    End If
                End If
                If Not moleReader Is Nothing Then
                    moleReader.Close()
                End If
            End If
        End If
        m_UpgradeToDo = Nothing
    End Sub

    ''' <summary>
    ''' Copies the database file into SavedDb as name_version_yyyyMMdd plus the original extension.
    ''' Example: tix.mdb at stored version 2.05.00 becomes tix_2.05.00_ followed by the eight-digit
    ''' date and .mdb; if that file exists, _#2 is added, then _#3 and so on.
    ''' </summary>
    Private Sub OldDbBackup(ByVal mdb As DataManager, Optional ByVal generate_exception As Boolean = False)
        If Not SavedOldDb Then
            Dim db_version As String = ""
            Dim safe_process As Boolean = True
            Dim moleReader As OleDbDataReader = Nothing
            Dim CheckVersion As String = "SELECT ST_VERSION FROM VERSION"
            ' Any failure reading the version is swallowed, so the backup still happens with
            ' db_version empty, giving a name like tix__ plus the date.
            Try
                moleReader = mdb.ExecuteQuery(CheckVersion)
                If Not moleReader Is Nothing Then
                    If moleReader.Read Then
                        db_version = moleReader("ST_VERSION").ToString()
                    End If
                End If
            Catch
                ' Catch every error!
            Finally
                If Not moleReader Is Nothing Then
                    If Not moleReader.IsClosed Then
                        moleReader.Close()
                    End If
                End If
            End Try
            Dim CurrentDbPath As String = mDbPath
            Dim CurrentDbFileInfo As System.IO.FileInfo = New System.IO.FileInfo(CurrentDbPath)
            Dim Dbnam As String = CurrentDbFileInfo.Name
            Dim Dbext As String = CurrentDbFileInfo.Extension
            'Infine uso il nome senza la sua estensione recuperata dall'info!
            Dbnam = Dbnam.Substring(0, Dbnam.Length - Dbext.Length)
            Dim ThisDbDateTime As DateTime = DateTime.Now
            ' Month and day are padded to two digits, so a four-digit year gives an eight-digit
            ' date part.
            Dim ThisDbDate As String = Dbnam & "_" & db_version & "_" & ThisDbDateTime.Year.ToString & ThisDbDateTime.Month.ToString.PadLeft(2, "0"c) & ThisDbDateTime.Day.ToString.PadLeft(2, "0"c)
            SavedDb = Application.StartupPath & "\SavedDb\" & ThisDbDate & CurrentDbFileInfo.Extension
            Dim FileCounter As Integer = 2
            Try
                If Not System.IO.Directory.Exists(Application.StartupPath & "\SavedDb") Then
                    System.IO.Directory.CreateDirectory(Application.StartupPath & "\SavedDb")
                End If
                ' The counter starts at 2 and rises until an unused name is found, so earlier
                ' backups from the same day and version are never overwritten.
                While System.IO.File.Exists(SavedDb)
                    SavedDb = Application.StartupPath & "\SavedDb\" & ThisDbDate & "_#" & FileCounter.ToString & CurrentDbFileInfo.Extension
                    FileCounter += 1
                End While
                System.IO.File.Copy(CurrentDbPath, SavedDb)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                safe_process = False
            End Try
            ' Without a backup no upgrade may run: the exception goes to the caller, or End stops
            ' the application at once.
            If Not safe_process Then
                If generate_exception Then
                    Throw New Upgrade.UpgradeException
                Else
                    End
                End If
            End If
            ' Set only after a successful copy, so if the exception path is taken and caught, the
            ' next upgrade tries the backup again.
            SavedOldDb = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless the Upgrade_ script exists. On Yes, the backup comes first so the copy
    ''' holds the pre-upgrade database, then each line runs through ExecuteCommand with no Catch
    ''' here.
    ''' </summary>
    Private Sub ProcessUpgrade(ByVal m_DB As DataManager, Optional ByVal generate_exception As Boolean = False)
        mConfig.InsertLog("DB UPGRADE: " & Name & ControlChars.NewLine, False)
        Dim m_UpgradeToDo As System.IO.FileInfo
        Dim m_Reader As System.IO.StreamReader
        Dim mQuery As String
        m_UpgradeToDo = New System.IO.FileInfo(Application.StartupPath & "\SQL\Upgrade_" & Name & ".sql")
        If m_UpgradeToDo.Exists Then
            If MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_UPGRADE_ASK", DTXT_UPGRADE_ASK), Name), FMain.Dictionary.GetText("TXT_UPGRADE_TO", DTXT_UPGRADE_TO) & " " & Name, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Yes Then
                OldDbBackup(m_DB, generate_exception)
                m_Reader = m_UpgradeToDo.OpenText()
                Do
                    mQuery = m_Reader.ReadLine()
                    If mQuery <> "" Then
                        ' If ExecuteCommand throws, the log ends with this QUERY line and no
                        ' EXECUTED line, marking the statement that failed.
                        mConfig.InsertLog("UPGRADE QUERY: " & mQuery & ControlChars.NewLine, False)
                        m_DB.ExecuteCommand(mQuery)
                        mConfig.InsertLog("UPGRADE EXECUTED" & ControlChars.NewLine, False)
                    End If
                Loop Until mQuery = ""
                m_Reader.Close()
            Else
                ' Declining: the caller gets UpgradeException, or the user is told and End closes
                ' the application, since the database cannot be used un-upgraded.
                If generate_exception Then
                    Throw New Upgrade.UpgradeException
                Else
                    MessageBox.Show(FMain.Dictionary.GetText("TXT_UPGRADE_NEEDED", DTXT_UPGRADE_NEEDED), FMain.Dictionary.GetText("TXT_UPGRADE_DATE_ERR", DTXT_UPGRADE_DATE_ERR), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    mConfig.InsertLog("UPGRADE " & Name & " CANCELLED" & ControlChars.NewLine, False)
                    End
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs each line of the Force_ script with logging, without asking the user and without a
    ''' backup; the loop stops at end of file or the first blank line.
    ''' </summary>
    Private Sub ProcessUpgradeForced(ByVal m_DB As DataManager, Optional ByVal generate_exception As Boolean = False)
        mConfig.InsertLog("DB UPGRADE FORCED: " & Name & ControlChars.NewLine, False)
        Dim m_UpgradeToDo As System.IO.FileInfo
        Dim m_Reader As System.IO.StreamReader
        Dim mQuery As String
        m_UpgradeToDo = New System.IO.FileInfo(Application.StartupPath & "\SQL\Force_" & Name & ".sql")
        If m_UpgradeToDo.Exists Then
            m_Reader = m_UpgradeToDo.OpenText()
            Do
                mQuery = m_Reader.ReadLine()
                If mQuery <> "" Then
                    mConfig.InsertLog("FORCED QUERY: " & mQuery & ControlChars.NewLine, False)
                    m_DB.ExecuteCommand(mQuery)
                    mConfig.InsertLog("FORCED QUERY" & ControlChars.NewLine, False)
                End If
            Loop Until mQuery = ""
            m_Reader.Close()
        End If
    End Sub
#End Region

#Region "Constants"
    ''' <summary>
    ''' Passed as the second argument to FMain.Dictionary.GetText together with their matching keys.
    ''' </summary>
    Private Const DTXT_UPGRADE_ASK As String = "The database is not upgraded to version {0}. The upgrade is necessary to use the application. Upgrade now?"
    Private Const DTXT_UPGRADE_TO As String = "Upgrade to version"
    Private Const DTXT_UPGRADE_NEEDED As String = "It is not possible to open the database if it isn't upgraded. The program will shut down."
    Private Const DTXT_UPGRADE_DATE_ERR As String = "Impossible to Access Data"
#End Region

#Region "Exceptions"
    ''' <summary>
    ''' Thrown when generate_exception is set and the user declines the upgrade or the backup copy
    ''' fails; it carries no message.
    ''' </summary>
    Public Class UpgradeException
        Inherits System.Exception
        Sub New()
        End Sub
    End Class
#End Region

End Class
