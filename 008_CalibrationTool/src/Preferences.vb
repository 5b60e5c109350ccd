''' <summary>
''' The user's choices kept between runs in _Preferences.xct beside the program (XmlSerializer).
''' </summary>
Public Class Preferences
    Public LanguageCode As String
    Public SerialPortName As String
    Public PlatformSelectedIndex As Integer
    Public BaudRate As Integer
    Public LocX As Integer
    Public LocY As Integer

    Private m_InstrumentAddressSelectedIndex As String = "0"

    ''' <summary>
    ''' The index in cbx_InstrumentAddress, kept as text.
    ''' </summary>
    Public Property InstrumentAddressSelectedIndex() As String
        Get
            Return m_InstrumentAddressSelectedIndex
        End Get
        Set(ByVal Value As String)
            m_InstrumentAddressSelectedIndex = Value
        End Set
    End Property
End Class

''' <summary>
''' One language of _Language.xct: its code and the name shown in LanguageForm.
''' </summary>
Public Structure Language
    Public Code As String
    Public Name As String
End Structure
