' Holds the hot-key console settings (key combination, footer, unit and other output options) and
' stores them as XML in the application's startup folder. DeSerializeConfiguration loads that
' file, or returns defaults when it is missing or unreadable. SerializeConfiguration writes the
' current values back. XmlSerializer builds instances through the parameterless constructor and
' fills the public properties, so those properties are what gets saved. Convert shapes a weight
' string for output using the unit and footer settings.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization

<Serializable()>
Public Class HotKeyConfig

    ''' <summary>
    ''' UsbPort through SdPortDirect take the values following PcPort, so they run from 3 to 6.
    ''' </summary>
    Public Enum BridgePort
        PrinterPort = 1
        PcPort = 2
        UsbPort
        SdPort
        UsbPortDirect
        SdPortDirect
    End Enum

    Private m_fsmodifiers As Integer
    Private m_vkey As Integer
    Private m_footer As String
    Private m_um As Boolean
    Private m_starticonized As Boolean
    Private m_AlibiPID As Boolean
    Private mFields As String
    Private mIntervalTime As Integer
    Private mSendStableWeight As Boolean
    ''' <summary>
    ''' Stays PrinterPort when the loaded file sets no value for it.
    ''' </summary>
    Private m_BridgePort As BridgePort = BridgePort.PrinterPort
    Private m_SendKey As Boolean
    Private m_ShiftDigits As Boolean

    Public Property SendUM() As Boolean
        Get
            Return m_um
        End Get
        Set(ByVal value As Boolean)
            m_um = value
        End Set
    End Property

    Public Property Footer() As String
        Get
            Return m_footer
        End Get
        Set(ByVal value As String)
            m_footer = value
        End Set
    End Property


    Public Property Modifiers() As Integer
        Get
            Return m_fsmodifiers
        End Get
        Set(ByVal value As Integer)
            m_fsmodifiers = value
        End Set
    End Property

    Public Property vkey() As Integer
        Get
            Return m_vkey
        End Get
        Set(ByVal value As Integer)
            m_vkey = value
        End Set
    End Property

    Public Property StartIconized As Boolean
        Get
            Return m_starticonized
        End Get
        Set(value As Boolean)
            m_starticonized = value
        End Set
    End Property

    Public Property AlibiPID As Boolean
        Get
            Return m_AlibiPID
        End Get
        Set(value As Boolean)
            m_AlibiPID = value
        End Set
    End Property

    Public Property Fields As String
        Get
            Return mFields
        End Get
        Set(value As String)
            mFields = value
        End Set
    End Property

    Public Property IntervalTime As Integer
        Get
            Return mIntervalTime
        End Get
        Set(value As Integer)
            mIntervalTime = value
        End Set
    End Property

    Public Property SendStableWeight As Boolean
        Get
            Return mSendStableWeight
        End Get
        Set(value As Boolean)
            mSendStableWeight = value
        End Set
    End Property

    Public Property BridgePortValue As BridgePort
        Get
            Return m_BridgePort
        End Get
        Set(value As BridgePort)
            m_BridgePort = value
        End Set
    End Property

    Public Property UseSendKey As Boolean
        Get
            Return m_SendKey
        End Get
        Set(value As Boolean)
            m_SendKey = value
        End Set
    End Property

    Public Property ShiftDigits As Boolean
        Get
            Return m_ShiftDigits
        End Get
        Set(value As Boolean)
            m_ShiftDigits = value
        End Set
    End Property


    Public Sub New()
        ' Default field layout for a new instance; a loaded file that contains Fields replaces it.
        mFields = "S;G U;K;T U;P"
    End Sub

    Public Shared Function DeSerializeConfiguration(Optional config_file As String = "HotKeyConfig.xml") As HotKeyConfig
        Dim ser As XmlSerializer = New XmlSerializer(GetType(HotKeyConfig))
        Dim file_stream As FileStream = Nothing
        Try

            ' The path is the startup folder joined with a backslash, so config_file is taken as
            ' relative to that folder.
            If File.Exists(Application.StartupPath + "\" + config_file) Then
                file_stream = New FileStream(Application.StartupPath + "\" + config_file, FileMode.Open)

                Dim config As New HotKeyConfig
                ' The instance created on the line above is discarded and replaced by the
                ' deserialized object.
                config = DirectCast(ser.Deserialize(file_stream), HotKeyConfig)
                file_stream.Close()
                Return config
            End If
            Return New HotKeyConfig

        Catch ex As Exception
            Return New HotKeyConfig
        Finally
            If file_stream IsNot Nothing Then
                file_stream.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' FileMode.Create truncates an existing file only after the settings have been serialized,
    ''' so a failed save leaves the old file. Exceptions are discarded, so a failed save returns
    ''' normally.
    ''' </summary>
    Public Sub SerializeConfiguration(Optional config_file As String = "HotKeyConfig.xml")
        Dim ser As XmlSerializer = New XmlSerializer(GetType(HotKeyConfig))
        Dim file_stream As FileStream = Nothing
        Try

            Dim buffer As New MemoryStream()
            ser.Serialize(buffer, Me)
            file_stream = New FileStream(Application.StartupPath + "\" + config_file, FileMode.Create)
            buffer.WriteTo(file_stream)
        Catch ex As Exception
        Finally
            If file_stream IsNot Nothing Then
                file_stream.Close()
            End If
        End Try

    End Sub

    Public Function Convert(Value As String) As String
        Dim d As String = Value.ToString
        ' Without the unit, the last three characters are cut: "12.50 kg" becomes "12.50". A
        ' string shorter than three characters makes Substring throw; that is caught and the
        ' string is left unchanged.
        If Not m_um Then
            Try
                d = d.Substring(0, d.Length - 3)
            Catch ex As Exception
            End Try
        End If

        ' Only the exact values CR, CRLF and TAB add a terminator. Any other footer, including
        ' none, adds nothing.
        Select Case m_footer
            Case "CR"
                d += vbCr
            Case "CRLF"
                d += vbCrLf
            Case "TAB"
                d += vbTab
            Case Else
        End Select
        Return d
    End Function

End Class
