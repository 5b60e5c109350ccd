' Keeps a device version record as separate fixed-width fields and converts it to and from one
' packed string, ay, of 28 or 32 characters. Read fills that string by running a RELF command over
' a serial port with retries, and CompareGreatEqual ranks the release numbers. ay and its aliases
' are excluded from XML, so SerializeVersion and DeSerializeVersion store the individual field
' properties and the timeout settings in Temp\Comment.xml under the startup folder. XMLVersionFile
' separately reads and writes a dotted version, a revision date and a comment in
' Setups\Version.xml, and splits the version into three numbers.
Imports System
Imports System.IO
Imports System.Math
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Imports System.Security
Imports System.Security.Cryptography

<Serializable()> _
Public Class Version

    ''' <summary>
    ''' Fields follow the order and widths of the packed string: two characters each for hardware,
    ''' legal, release, sub-release and bug release, eight for the name (stored trimmed), two for
    ''' language, three plus one for key level and option, three plus one for pic level and option,
    ''' then four of COM data, 32 in all.
    ''' </summary>
    Private m_Hardware_Version As String = ""
    Private m_Legal_Version As String = ""
    Private m_Firmware_Release As String = ""
    Private m_Firmware_SubRelease As String = ""
    Private m_Firmware_BugRelease As String = ""
    Private m_Firmware_Name As String = ""
    Private m_Language As String = ""
    Private m_Key_Level As String = ""
    Private m_Key_Option As String = ""
    Private m_Pic_Level As String = ""
    Private m_Pic_Option As String = ""
    Private m_Com_Data As String = ""

    Private m_Flag As Boolean

    ''' <summary>
    ''' Read hands these to each RELF command: Timeout goes to Start, AbsoluteTimeout is copied onto
    ''' the command, and Retry caps the number of attempts.
    ''' </summary>
    Private mTimeout As Integer = 2000
    Private mAbsoluteTimeout As Integer = 0
    Private mRetry As Integer = 3

    ''' <summary>
    ''' This value is copied onto every RELF command's CloseOnTerminate. Being a private field, it
    ''' is not written by the XML serializer.
    ''' </summary>
    Private mCloseOnTerminate As Boolean = False

#Region "Constructors"

    Public Sub New()
    End Sub

    Public Sub New(ByVal terminate As Boolean)
        mCloseOnTerminate = terminate
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Rebuilds the packed string from the fields, padding the trimmed name back to eight
    ''' characters with Space so every later field sits at its fixed offset; with all fields empty
    ''' the result is eight spaces.
    ''' </summary>
    <XmlIgnore()> _
    Public Property ay() As String
        Get
            Dim str As String = ""
            str &= m_Hardware_Version & m_Legal_Version & m_Firmware_Release & m_Firmware_SubRelease & m_Firmware_BugRelease & m_Firmware_Name & Space(8 - m_Firmware_Name.Length) & m_Language & m_Key_Level & m_Key_Option & m_Pic_Level & m_Pic_Option & m_Com_Data
            Return str
        End Get
        Set(ByVal Value As String)
            ' A 28-character value carries no COM data, so that part is chosen from the hardware
            ' version; a 32-character value brings its own in the last four characters; any other
            ' length leaves every field untouched.
            If Value.Length = 28 Then
                m_Hardware_Version = Value.Substring(0, 2)
                m_Legal_Version = Value.Substring(2, 2)
                m_Firmware_Release = Value.Substring(4, 2)
                m_Firmware_SubRelease = Value.Substring(6, 2)
                m_Firmware_BugRelease = Value.Substring(8, 2)
                m_Firmware_Name = Value.Substring(10, 8).Trim
                m_Language = Value.Substring(18, 2)
                m_Key_Level = Value.Substring(20, 3)
                m_Key_Option = Value.Substring(23, 1)
                m_Pic_Level = Value.Substring(24, 3)
                m_Pic_Option = Value.Substring(27, 1)
                ' OrElse stops at the first match, so "03" and "02" never reach Integer.Parse;
                ' "10" parses to 10 and takes this branch, while "01" and "05" parse to 1 and 5
                ' and fall to their own cases. A hardware code that is not a number makes
                ' Integer.Parse throw.
                If Me.m_Hardware_Version = "03" OrElse Me.m_Hardware_Version = "02" OrElse Integer.Parse(Me.m_Hardware_Version) >= 8 Then
                    m_Com_Data = "0011"
                ElseIf Me.m_Hardware_Version = "01" Then
                    m_Com_Data = "1110"
                ElseIf Me.m_Hardware_Version = "05" Then
                    m_Com_Data = "0110"
                Else
                    m_Com_Data = "1111"
                End If
            ElseIf Value.Length = 32 Then
                m_Hardware_Version = Value.Substring(0, 2)
                m_Legal_Version = Value.Substring(2, 2)
                m_Firmware_Release = Value.Substring(4, 2)
                m_Firmware_SubRelease = Value.Substring(6, 2)
                m_Firmware_BugRelease = Value.Substring(8, 2)
                m_Firmware_Name = Value.Substring(10, 8).Trim
                m_Language = Value.Substring(18, 2)
                m_Key_Level = Value.Substring(20, 3)
                m_Key_Option = Value.Substring(23, 1)
                m_Pic_Level = Value.Substring(24, 3)
                m_Pic_Option = Value.Substring(27, 1)
                m_Com_Data = Value.Substring(28, 4)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The version string of ay, under the name the forms use.
    ''' </summary>
    <XmlIgnore()> _
    Public Property Version() As String
        Get
            Return ay
        End Get
        Set(ByVal Value As String)
            ay = Value
        End Set
    End Property

    ''' <summary>
    ''' ay, as the scales are matched by.
    ''' </summary>
    <XmlIgnore()> _
    Public ReadOnly Property VersionString() As String
        Get
            Return ay
        End Get
    End Property

    ''' <summary>
    ''' The 28-character RELF of the firmware: ay without the COM data, as driver files and
    ''' archive structures carry it.
    ''' </summary>
    <XmlIgnore()> _
    Public ReadOnly Property FirmWareReleaseID() As String
        Get
            ' Needs the fields loaded, since ay must be at least 28 characters long for
            ' Substring(0, 28) to succeed.
            Return ay.Substring(0, 28)
        End Get
    End Property

    <XmlIgnore()> _
    Public ReadOnly Property Flag() As Boolean
        Get
            Return Me.m_Flag
        End Get
    End Property

    Public Property Hardware_Version() As String
        Get
            Return m_Hardware_Version
        End Get
        Set(ByVal Value As String)
            Me.m_Hardware_Version = Value
        End Set
    End Property

    Public Property Legal_Version() As String
        Get
            Return m_Legal_Version
        End Get
        Set(ByVal Value As String)
            Me.m_Legal_Version = Value
        End Set
    End Property

    Public Property Firmware_Release() As String
        Get
            Return m_Firmware_Release
        End Get
        Set(ByVal Value As String)
            Me.m_Firmware_Release = Value
        End Set
    End Property

    Public Property Firmware_SubRelease() As String
        Get
            Return m_Firmware_SubRelease
        End Get
        Set(ByVal Value As String)
            Me.m_Firmware_SubRelease = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a readable label: name "ABC", release "01", sub-release "02", bug release "03" and
    ''' language "EN" give "ABC 01.02.03 EN".
    ''' </summary>
    Public ReadOnly Property Obfuscated_Version() As String
        Get
            Return Me.m_Firmware_Name & " " & Me.m_Firmware_Release & "." & Me.m_Firmware_SubRelease & "." & Me.m_Firmware_BugRelease & " " & Me.m_Language
        End Get
    End Property

    Public Property Firmware_BugRelease() As String
        Get
            Return m_Firmware_BugRelease
        End Get
        Set(ByVal Value As String)
            Me.m_Firmware_BugRelease = Value
        End Set
    End Property

    Public Property Firmware_Name() As String
        Get
            Return m_Firmware_Name
        End Get
        Set(ByVal Value As String)
            Me.m_Firmware_Name = Value
        End Set
    End Property
        
    Public Property Language() As String
        Get
            Return m_Language
        End Get
        Set(ByVal Value As String)
            Me.m_Language = Value
        End Set
    End Property

    Public Property Key_Level() As String
        Get
            Return m_Key_Level
        End Get
        Set(ByVal Value As String)
            Me.m_Key_Level = Value
        End Set
    End Property

    Public Property Key_Option() As String
        Get
            Return m_Key_Option
        End Get
        Set(ByVal Value As String)
            Me.m_Key_Option = Value
        End Set
    End Property

    Public Property Pic_Level() As String
        Get
            Return m_Pic_Level
        End Get
        Set(ByVal Value As String)
            Me.m_Pic_Level = Value
        End Set
    End Property

    Public Property Pic_Option() As String
        Get
            Return m_Pic_Option
        End Get
        Set(ByVal Value As String)
            Me.m_Pic_Option = Value
        End Set
    End Property

    Public Property COM_Data() As String
        Get
            Return m_Com_Data
        End Get
        Set(ByVal Value As String)
            Me.m_Com_Data = Value
        End Set
    End Property

    Public Property Timeout() As Integer
        Get
            Return mTimeout
        End Get
        Set(ByVal Value As Integer)
            mTimeout = Value
        End Set
    End Property

    Public Property AbsoluteTimeout() As Integer
        Get
            Return mAbsoluteTimeout
        End Get
        Set(ByVal Value As Integer)
            mAbsoluteTimeout = Value
        End Set
    End Property

    Public Property Retry() As Integer
        Get
            Return mRetry
        End Get
        Set(ByVal Value As Integer)
            mRetry = Value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Runs the RELF command at least once and repeats while its LastException has a nonzero number
    ''' and attempts remain: Retry 3 allows at most three tries, and Retry 0 or below allows just
    ''' one. Each pass disposes the previous command before building a new one.
    ''' </summary>
    Public Function Read(ByVal m_Serial As Dallaza.Communication.SerialPort) As Boolean
        ' Versione
        Dim m_RelfCommand As Dallaza.Instruments.CommCommandRelf
        Dim rep As Integer = mRetry
        Do
            If m_RelfCommand IsNot Nothing Then m_RelfCommand.Dispose()
            m_RelfCommand = New Dallaza.Instruments.CommCommandRelf(m_Serial)
            m_RelfCommand.CloseOnTerminate = mCloseOnTerminate
            m_RelfCommand.AbsoluteTimeout = mAbsoluteTimeout
            m_RelfCommand.Start(mTimeout)
            ' The loop polls Done every 10 ms, holding the calling thread until the command
            ' reports it is finished.
            While Not m_RelfCommand.Done
                Threading.Thread.Sleep(10)
            End While
            rep -= 1
        Loop While m_RelfCommand.LastException.Number <> 0 AndAlso rep > 0
        ' ay is set from the last attempt even when every try failed; the setter ignores a reply
        ' that is not 28 or 32 characters, keeping the earlier fields. Success depends only on a
        ' nonempty Response.
        ay = m_RelfCommand.Version
        Dim versione As String = m_RelfCommand.Response
        m_RelfCommand.Dispose()
        Return versione <> ""
    End Function

    ''' <summary>
    ''' Joins release, sub-release and bug release into one number and compares it by Val: "01",
    ''' "02", "03" give 10203, which is at least Val("010200") = 10200, so the result is True. Val
    ''' reads only leading digits and gives 0 when there are none.
    ''' </summary>
    Public Function CompareGreatEqual(ByVal m_Relf As String) As Boolean
        Return Val(Me.m_Firmware_Release & Me.m_Firmware_SubRelease & Me.m_Firmware_BugRelease) >= (Val(m_Relf))
    End Function

    ''' <summary>
    ''' The FileStream is opened before the Try, so a missing file throws to the caller, while a
    ''' file that fails to deserialize is closed and yields Nothing.
    ''' </summary>
    Public Shared Function DeSerializeVersion() As Version
        Dim x As XmlSerializer
        Dim flusso As FileStream
        Dim ver As Version
        x = New XmlSerializer(GetType(Version))
        flusso = New FileStream(Application.StartupPath() & "\Temp\Comment.xml", FileMode.Open)
        Try
            ver = x.Deserialize(flusso)
            flusso.Close()
            Return ver
        Catch ex As Exception
            flusso.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' FileMode.Create overwrites any earlier file. Only public read-write properties without
    ''' XmlIgnore are written, so ay, Version and Flag are left out, as are the read-only members.
    ''' </summary>
    Public Sub SerializeVersion()
        Dim x As XmlSerializer
        Dim flusso As FileStream
        x = New XmlSerializer(GetType(Version))
        flusso = New FileStream(Application.StartupPath() & "\Temp\Comment.xml", FileMode.Create)
        x.Serialize(flusso, Me)
        flusso.Close()
    End Sub

#End Region

End Class

<Serializable()> _
Public Class XMLVersionFile

    Private mVersion As String = "Not found"

    Public Property Version() As String
        Get
            Return mVersion
        End Get
        Set(ByVal value As String)
            mVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Each of these three functions expects exactly three dot-separated parts and returns 0
    ''' otherwise, or when its own part is not an integer. "2.10.5" gives 2, 10 and 5, "2.10" gives
    ''' 0 from all three, and "2.x.5" gives 0 only for the minor part; the default "Not found" gives
    ''' 0 throughout.
    ''' </summary>
    Public Function MajorVersion() As Integer
        Dim major As Integer = 0
        Dim arr() As String = mVersion.Split("."c)
        If arr IsNot Nothing AndAlso arr.Length = 3 Then
            If Not Integer.TryParse(arr(0), major) Then
                major = 0
            End If
        End If
        Return major
    End Function

    Public Function MinorVersion() As Integer
        Dim minor As Integer = 0
        Dim arr() As String = mVersion.Split("."c)
        If arr IsNot Nothing AndAlso arr.Length = 3 Then
            If Not Integer.TryParse(arr(1), minor) Then
                minor = 0
            End If
        End If
        Return minor
    End Function

    Public Function SubVersion() As Integer
        Dim sub_version As Integer = 0
        Dim arr() As String = mVersion.Split("."c)
        If arr IsNot Nothing AndAlso arr.Length = 3 Then
            If Not Integer.TryParse(arr(2), sub_version) Then
                sub_version = 0
            End If
        End If
        Return sub_version
    End Function

    Private mDateRevision As String = "01/01/80"

    Public Property DateRevision() As String
        Get
            Return mDateRevision
        End Get
        Set(ByVal value As String)
            mDateRevision = value
        End Set
    End Property

    Private mComment As String = ""

    Public Property Comment() As String
        Get
            Return mComment
        End Get
        Set(ByVal value As String)
            mComment = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by DeserializeXMLFileVersion after a successful read; being read-only, it is
    ''' neither written nor read by the serializer.
    ''' </summary>
    Private mExistRevision As Boolean = False

    Public ReadOnly Property ExistRevision() As Boolean
        Get
            Return mExistRevision
        End Get
    End Property

    ''' <summary>
    ''' There are three outcomes: a file that reads correctly returns its contents with
    ''' ExistRevision True, a missing file returns a fresh default with ExistRevision False, and any
    ''' exception returns Nothing, which callers must test for. A nonempty xmlfile_param replaces
    ''' the default path under Setups.
    ''' </summary>
    Public Shared Function DeserializeXMLFileVersion(Optional ByVal xmlfile_param As String = "") As XMLVersionFile
        Dim xmlfiletouse As String = Application.StartupPath & "\Setups\Version.xml"
        If xmlfile_param <> "" Then xmlfiletouse = xmlfile_param
        Dim x As XmlSerializer
        Dim flusso As FileStream
        Dim ver As XMLVersionFile
        Try
            If New FileInfo(xmlfiletouse).Exists Then
                flusso = New FileStream(xmlfiletouse, FileMode.Open)
                x = New XmlSerializer(GetType(XMLVersionFile))
                ver = x.Deserialize(flusso)
                flusso.Close()
                ' setta flag di versione trovata su file
                ver.mExistRevision = True
                Return ver
            Else
                Return New XMLVersionFile
            End If
        Catch ex As Exception
            If flusso IsNot Nothing Then flusso.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes to the default Setups path and overwrites it, even for an instance read from another
    ''' file.
    ''' </summary>
    Public Sub SerializeXMLFileVersion()
        Dim x As XmlSerializer
        Dim flusso As FileStream
        x = New XmlSerializer(GetType(XMLVersionFile))
        flusso = New FileStream(Application.StartupPath() & "\Setups\Version.xml", FileMode.Create)
        x.Serialize(flusso, Me)
        flusso.Close()
    End Sub

End Class
