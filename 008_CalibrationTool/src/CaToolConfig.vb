' Holds the calibration tool's configuration: hardware entries, digital cell brand lists,
' divisions, auto-load detection limits for each crane type, error codes and options, plus lookups
' over them. Lookups scan the public arrays in order, so those arrays must be filled before any
' lookup is called, because For Each over a Nothing array throws. XmlLanguageReader wraps a
' forward-only XML reader. It finds sections by element name and, optionally, by an attribute
' value. It reads element content from the current position, and it can reopen the file to search
' again from the start.
Option Explicit On
Option Strict On

Imports System.Xml

Public Class CaToolConfig

    ''' <summary>
    ''' Filter group id used for hardware ids that are not in Hardwares, through the placeholder
    ''' built in GetHardwareFromId.
    ''' </summary>
    Public Const FILTER_LIST_NONE As Integer = 0

    Public Class Hardware
        Public Id As Integer
        Public Name As String
        Public FilterGroupId As Integer
    End Class
    Public Structure DigitalCellBrand
        Public Name As String
        Public Value As Integer
    End Structure

    Public Structure DigitalCellList
        Public DigitalCellBrands() As DigitalCellBrand  '  Group of attached digital cell brands for this CommonLib version
    End Structure


    Public Structure Division
        Public Value As Integer
    End Structure

    Public Structure EquAutoLoadDetect
        Public MinLoadAdcPoints As Integer
        Public MinRatioChannels As Single
        Public RandomNoiseMaxAdcPoints As Integer
    End Structure


    '<!ErrorCode Code="0x11" Description="Power Failure during the Calibration"/>
    Public Structure ErrorCode
        Public Code As String
        Public Description As String
    End Structure


    Public Structure SOptions
        Public TimeoutSecWRJE As Integer
        Public TimeoutMsOnAck As Integer
        Public TimeoutMsOnData As Integer
        Public StabilityTimeMs As Integer
        Public StabilityRangePt As Integer
        Public TouchColorName As String
        Public FormTitle As String
        Public CompanyLogoFileName As String
        Public WebURL As String
        Public PanelLogoColorName As String
    End Structure


    ' NOTE: This Coll is from 0 to 2 (Normal Crane - Stellar Crane - Compact Crane)
    Public EquAutoLoadDetects(2) As EquAutoLoadDetect
    Public ErrorCodes() As ErrorCode
    Public Options As SOptions

    Public Hardwares() As Hardware
    Public Divisions() As Division

    '  List of digital cell lists for our auto-load configuration algorithms
    Public DigitalCellLists() As DigitalCellList



    '  FUNCTIONS

    Default Public ReadOnly Property HardwareNameFromId(ByVal Id As Integer) As String
        Get
            ' GetHardwareFromId returns a placeholder for unknown ids, so an id of 7 that is not
            ' listed yields the name "? (7)".
            Dim hw As Hardware = GetHardwareFromId(Id)
            If hw Is Nothing Then
                Return "?"
            End If
            Return hw.Name
        End Get
    End Property

    Public ReadOnly Property GetFilterGroupIdFromHwId(ByVal HwId As Integer) As Integer
        Get
            ' An unknown HwId gets the placeholder's FilterGroupId, which is FILTER_LIST_NONE.
            Dim hw As Hardware = GetHardwareFromId(HwId)
            If hw Is Nothing Then
                Return FILTER_LIST_NONE
            End If
            Return hw.FilterGroupId
        End Get
    End Property

    ''' <summary>
    ''' Linear search of the chosen list for the first brand whose Value equals ValueId; returns its
    ''' index boxed as Object, or -1, and an out-of-range DigitalCellListIndex throws.
    ''' </summary>
    Public ReadOnly Property DigitalCellBrandIndexFromCodeValue(ByVal DigitalCellListIndex As Integer, ByVal ValueId As Integer) As Object
        Get
            Dim Index As Integer
            For Index = 0 To DigitalCellLists(DigitalCellListIndex).DigitalCellBrands.GetUpperBound(0)
                If DigitalCellLists(DigitalCellListIndex).DigitalCellBrands(Index).Value = ValueId Then
                    Return Index
                End If
            Next Index
            Return -1
        End Get
    End Property

    Public ReadOnly Property DigitalCellBrandValueIdFromIndex(ByVal DigitalCellListIndex As Integer, ByVal Index As Integer) As Object
        Get
            ' Inverse of DigitalCellBrandIndexFromCodeValue, with no range check: an invalid list
            ' or brand index throws IndexOutOfRangeException.
            Return DigitalCellLists(DigitalCellListIndex).DigitalCellBrands(Index).Value
        End Get
    End Property

    ''' <summary>
    ''' Returns the Description of the first entry whose Code equals ErrorCode, or an empty string
    ''' if none matches.
    ''' </summary>
    Public Function GetErrorCodeDescription(ByVal ErrorCode As String) As String
        Dim aErrCode As ErrorCode
        For Each aErrCode In ErrorCodes
            If ErrorCode = aErrCode.Code Then Return aErrCode.Description
        Next
        Return ""
    End Function


    ''' <summary>
    ''' Chooses digital cell list 1 when the integer form of the version reaches the threshold for
    ''' its major prefix, 10606 for "01." and 21000 for "02."; otherwise it chooses 0. With any
    ''' other prefix firstVersion stays 0, so any non-negative version gives 1.
    ''' </summary>
    Public Function DigitalCellListIndexFromCommonLibVersion(ByVal CommonLibVersion As String) As Integer
        Dim cliVersion As Integer = Util.GetVersionAsInt(CommonLibVersion)
        Dim firstVersion As Integer
        If CommonLibVersion.StartsWith("01.") Then
            firstVersion = 10606
        ElseIf CommonLibVersion.StartsWith("02.") Then
            firstVersion = 21000
        End If
        If cliVersion >= firstVersion Then
            Return 1
        End If
        Return 0
    End Function


    ''' <summary>
    ''' On a hit this returns the instance stored in Hardwares, so changes made by callers alter the
    ''' configuration. On a miss it returns a new placeholder that is not added to the array.
    ''' </summary>
    Private Function GetHardwareFromId(ByVal Id As Integer) As Hardware
        For Each hw As Hardware In Hardwares
            If hw.Id = Id Then Return hw
        Next
        Return New Hardware() With {.Id = Id, .Name = "? (" & Id.ToString & ")", .FilterGroupId = FILTER_LIST_NONE}
    End Function

End Class

' *******************************************************************************************************

Public Delegate Function GetTranslatedTextDelegate(ByVal Text As String) As String


Public Class XmlLanguageReader

    Private theReader As InnerXmlTextReader
    ''' <summary>
    ''' Kept so that GoToSection with FromBOF can reopen the same file.
    ''' </summary>
    Private theXmlFileName As String

    Private Class InnerXmlTextReader
        Inherits XmlTextReader
        Public Sub New(ByVal XmlFileName As String)
            MyBase.New(XmlFileName)
            ' With no resolver, the reader does not fetch external resources such as DTDs or
            ' external entities.
            Me.XmlResolver = Nothing
        End Sub
        ''' <summary>
        ''' Read runs before the test, so the node the reader is on is never matched. On success the
        ''' reader is left on the matching start tag.
        ''' </summary>
        Public Function GoToSection(ByVal SectionName As String) As Boolean
            Do While Not MyBase.EOF
                MyBase.Read()
                If (Me.NodeType = XmlNodeType.Element) And (Name = SectionName) Then
                    Return True
                End If
            Loop
            Return False
        End Function
        ''' <summary>
        ''' A same-named element whose attribute differs is skipped as a whole subtree, so
        ''' same-named elements nested inside it are never examined.
        ''' </summary>
        Public Function GoToSection(ByVal SectionName As String, ByVal AttributeName As String, ByVal AttributeValue As String) As Boolean
            Dim skipped As Boolean = False
            Do While Not MyBase.EOF
                If Not skipped Then MyBase.Read()
                skipped = False
                If (Me.NodeType = XmlNodeType.Element) And (Name = SectionName) And HasAttributes Then
                    If (GetAttribute(AttributeName) = AttributeValue) Then
                        Return True
                    Else
                        ' Skip already leaves the reader on the next node, so the skipped flag
                        ' prevents a Read that would pass over that node unchecked.
                        Skip()
                        skipped = True
                    End If
                End If
            Loop
            Return False
        End Function
        ''' <summary>
        ''' For &lt;S&gt;&lt;A/&gt;&lt;B/&gt;&lt;/S&gt;, searching for "C" from S reads A and B,
        ''' then returns False at &lt;/S&gt;. The search therefore stops when the enclosing element
        ''' closes. An end tag named ElemName is passed over.
        ''' </summary>
        Public Overloads Function ReadNextElement(ByVal ElemName As String) As Boolean
            Do While Not MyBase.EOF
                If Not MyBase.Read() Then Return False
                Select Case Me.NodeType
                    Case XmlNodeType.Element
                        If (Me.Name = ElemName) Then Return True
                    Case XmlNodeType.EndElement
                        If (Not (Me.Name = ElemName)) Then Return False
                End Select
            Loop
            Return False
        End Function
    End Class

    '  theXmlFileName is the full path

    Public Sub New(ByVal XmlFileName As String)
        theXmlFileName = XmlFileName
        ' The file is opened here, so a missing or unreadable file raises from the constructor.
        theReader = New InnerXmlTextReader(theXmlFileName)
    End Sub

    Public Sub Close()
        theReader.Close()
        theXmlFileName = Nothing
    End Sub


    ''' <summary>
    ''' XmlTextReader only moves forward, so FromBOF closes the reader and reopens it on the stored
    ''' file to search from the beginning.
    ''' </summary>
    Public Function GoToSection(ByVal SectionName As String, ByVal AttributeName As String, ByVal AttributeValue As String, ByVal FromBOF As Boolean) As Boolean
        If FromBOF Then
            If (theReader IsNot Nothing) Then theReader.Close()
            theReader = New InnerXmlTextReader(theXmlFileName)
            If (theReader Is Nothing) Then Return False
        End If
        Return theReader.GoToSection(SectionName, AttributeName, AttributeValue)
    End Function

    Public Function GoToSection(ByVal SectionName As String, ByVal AttributeName As String, ByVal AttributeValue As String) As Boolean
        Return theReader.GoToSection(SectionName, AttributeName, AttributeValue)
    End Function

    ''' <summary>
    ''' The Boolean result is returned boxed as Object.
    ''' </summary>
    Public Function GoToSection(ByVal SectionName As String) As Object
        Return theReader.GoToSection(SectionName)
    End Function

    Public Function ReadNextElement(ByVal ElemName As String) As Boolean
        Return theReader.ReadNextElement(ElemName)
    End Function

    ''' <summary>
    ''' The reader must be on an element; its text is returned and the reader moves past the end
    ''' tag.
    ''' </summary>
    Public Function ReadElementString() As String
        Return theReader.ReadElementString
    End Function

    ''' <summary>
    ''' Throws if the element content does not parse as an integer.
    ''' </summary>
    Public Function ReadElementContentAsInt() As Integer
        Return theReader.ReadElementContentAsInt()
    End Function

    Public Function HasAttributes() As Boolean
        Return theReader.HasAttributes
    End Function

    ''' <summary>
    ''' Returns Nothing when the current node lacks the attribute.
    ''' </summary>
    Public Function GetAttribute(ByVal name As String) As String
        Return theReader.GetAttribute(name)
    End Function

End Class
