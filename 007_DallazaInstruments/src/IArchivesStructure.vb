''' <summary>
''' A collection contract for archive definitions. Add takes a name, a maximum record count, a
''' record size, decimals and an index. Read takes a serial port and a language id and returns a
''' Boolean.
''' </summary>
Public Interface IArchivesStructure
    Inherits System.Collections.ICollection
    Sub DeleteAll()
    Property IDScale() As Integer
    Property NewStructure() As Boolean
    Sub Add(ByVal Name As String, ByVal NMaxRecords As Integer, ByVal RecordSize As Integer, ByVal Decimals As Integer, ByVal Index As Integer, Optional ByVal ID As Integer = 0)
    Function Read(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal langid As String, Optional ByVal newstructure As Boolean = False, Optional ByVal doevents As Boolean = False) As Boolean
End Interface
