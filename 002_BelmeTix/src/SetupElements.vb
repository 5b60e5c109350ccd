''' <summary>
''' The elements of a setup, loaded from the driver XML of the scale. The file holds
''' root\VERS\ENV sections; the "setup" section (attribute size: the flash area in bytes) holds
''' the flash elements and the "ram" section holds INTERVAL nodes (attributes from and to, the
''' instrument addresses) with the RAM elements. Inside a section, CATEGORY nodes (attributes
''' name, pos, rows, cols, row, width, align, num) group elements into tabs and separators, and
''' UNION nodes hold elements that share one location.
''' </summary>
Public Class SetupElements
    Inherits CollectionBase

    Public Enum SETUP_AREA_LOCATION
        SETUP_FLASH
        SETUP_RAM
    End Enum

    Public Structure RAMINTERVAL
        Dim FromAdd As Integer
        Dim ToAdd As Integer
    End Structure

    Public Event OnProgress(ByVal Message As String)

    Private m_XmlDoc As Xml.XmlDocument
    Private m_RamIntervals As List(Of RAMINTERVAL)
    Private m_SetupFlashAreaSize As Integer
    Private m_Scale As Scale
    Private m_TotalNodes As Integer
    Private m_LoadedNodes As Integer

    Default Public ReadOnly Property Item(ByVal Index As Integer) As SetupElement
        Get
            Return CType(Me.InnerList(Index), SetupElement)
        End Get
    End Property

    Public Function Add(ByVal Value As SetupElement) As SetupElement
        Me.InnerList.Add(Value)
        Return Value
    End Function

    ''' <summary>
    ''' The loaded driver document; Setup adds DEFAULT nodes to it and saves it.
    ''' </summary>
    Public ReadOnly Property XmlDoc() As Xml.XmlDocument
        Get
            Return m_XmlDoc
        End Get
    End Property

    ''' <summary>
    ''' Bytes of the flash area: the size attribute of the setup section, or else the bytes its
    ''' elements take.
    ''' </summary>
    Public ReadOnly Property SetupFlashAreaSize() As Integer
        Get
            Return m_SetupFlashAreaSize
        End Get
    End Property

    ''' <summary>
    ''' True when any element value differs from its loaded value.
    ''' </summary>
    Public ReadOnly Property Changed() As Boolean
        Get
            For Each e As SetupElement In Me.InnerList
                If e.Changed Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The RAM intervals in file order, or Nothing when the file has none.
    ''' </summary>
    Public Function GetRamIntervals() As RAMINTERVAL()
        If m_RamIntervals Is Nothing OrElse m_RamIntervals.Count = 0 Then Return Nothing
        Return m_RamIntervals.ToArray()
    End Function

    ''' <summary>
    ''' Loads every element of the file, decoding each value from SetupElement.SetupString. The
    ''' flash elements come first, from location 0; the RAM elements follow the flash area, one
    ''' interval after the other, as Setup.MakeMot lays out the setup string.
    ''' </summary>
    Public Sub LoadFile(ByVal filename As String, ByVal setup_scale As Scale)
        Me.InnerList.Clear()
        m_Scale = setup_scale
        m_RamIntervals = New List(Of RAMINTERVAL)
        m_XmlDoc = New Xml.XmlDocument
        m_XmlDoc.Load(filename)

        Dim flash_env As Xml.XmlElement = Nothing
        Dim ram_env As Xml.XmlElement = Nothing
        Dim vers As Xml.XmlNode = m_XmlDoc.DocumentElement.SelectSingleNode("VERS")
        If vers Is Nothing Then vers = m_XmlDoc.DocumentElement
        For Each env As Xml.XmlNode In vers.ChildNodes
            If TypeOf env Is Xml.XmlElement AndAlso Not env.Attributes("name") Is Nothing Then
                Select Case env.Attributes("name").Value.ToUpper(Globalization.CultureInfo.InvariantCulture)
                    Case "SETUP"
                        flash_env = env
                    Case "RAM"
                        ram_env = env
                End Select
            End If
        Next

        m_TotalNodes = 0
        m_LoadedNodes = 0
        If Not flash_env Is Nothing Then m_TotalNodes += flash_env.GetElementsByTagName("NAME").Count
        If Not ram_env Is Nothing Then m_TotalNodes += ram_env.GetElementsByTagName("NAME").Count

        SetupElement.CurrentLocation = 0
        SetupElement.CurrentXmlElementID = 0
        m_SetupFlashAreaSize = 0
        If Not flash_env Is Nothing Then
            If Not flash_env.Attributes("size") Is Nothing Then
                m_SetupFlashAreaSize = ParseNumber(flash_env.Attributes("size").Value)
            End If
            LoadNodes(flash_env, New CategoryInfo(flash_env.Attributes("name").Value), SETUP_AREA_LOCATION.SETUP_FLASH, "")
            If m_SetupFlashAreaSize <= 0 Then m_SetupFlashAreaSize = SetupElement.CurrentLocation
        End If

        If Not ram_env Is Nothing Then
            Dim ram_start As Integer = m_SetupFlashAreaSize
            For Each interval As Xml.XmlNode In ram_env.ChildNodes
                If TypeOf interval Is Xml.XmlElement AndAlso interval.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INTERVAL" Then
                    Dim ri As New RAMINTERVAL
                    ri.FromAdd = ParseNumber(interval.Attributes("from").Value)
                    ri.ToAdd = ParseNumber(interval.Attributes("to").Value)
                    m_RamIntervals.Add(ri)
                    SetupElement.CurrentLocation = ram_start
                    LoadNodes(interval, New CategoryInfo(ram_env.Attributes("name").Value), SETUP_AREA_LOCATION.SETUP_RAM, "")
                    ram_start += ri.ToAdd - ri.FromAdd + 1
                End If
            Next
        End If
        RaiseEvent OnProgress("100%")
    End Sub

    ''' <summary>
    ''' The category path that the elements of a CATEGORY node get: names and positions joined
    ''' by backslashes, as FSetup splits them into tab and separator, and the layout of the tab.
    ''' </summary>
    Private Class CategoryInfo
        Public Path As String
        Public Position As String = "0"
        Public Rows As Integer = -1
        Public Coloumns As Integer = -1
        Public Row As Integer = -1
        Public Width As Integer = -1
        Public Align As SetupElement.TextAlign = SetupElement.TextAlign.ALIGN_LEFT

        Public Sub New(ByVal root As String)
            Path = root
        End Sub

        Public Function Child(ByVal node As Xml.XmlNode, ByVal name As String) As CategoryInfo
            Dim c As CategoryInfo = DirectCast(Me.MemberwiseClone(), CategoryInfo)
            c.Path = Path & "\" & name
            c.Position = Position & "\" & Attribute(node, "pos", "")
            c.Rows = CInt(Attribute(node, "rows", Rows.ToString))
            c.Coloumns = CInt(Attribute(node, "cols", Coloumns.ToString))
            c.Row = CInt(Attribute(node, "row", "-1"))
            c.Width = CInt(Attribute(node, "width", Width.ToString))
            Select Case Attribute(node, "align", "").ToUpper(Globalization.CultureInfo.InvariantCulture)
                Case "CENTER"
                    c.Align = SetupElement.TextAlign.ALIGN_CENTER
                Case "RIGHT"
                    c.Align = SetupElement.TextAlign.ALIGN_RIGHT
                Case "LEFT"
                    c.Align = SetupElement.TextAlign.ALIGN_LEFT
            End Select
            Return c
        End Function
    End Class

    Private Shared Function Attribute(ByVal node As Xml.XmlNode, ByVal name As String, ByVal def As String) As String
        If node.Attributes Is Nothing OrElse node.Attributes(name) Is Nothing Then Return def
        Return node.Attributes(name).Value
    End Function

    ''' <summary>
    ''' Decimal, or hexadecimal with a 0x or &amp;H prefix.
    ''' </summary>
    Private Shared Function ParseNumber(ByVal s As String) As Integer
        s = s.Trim
        If s.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToInt32(s.Substring(2), 16)
        If s.StartsWith("&H", StringComparison.OrdinalIgnoreCase) Then Return Convert.ToInt32(s.Substring(2), 16)
        Return Integer.Parse(s, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' True when the node is limited by a "scale" attribute to firmware names other than the
    ''' scale's, as SetupElement filters its own children.
    ''' </summary>
    Private Function OtherScale(ByVal node As Xml.XmlNode) As Boolean
        Dim sc As String = Attribute(node, "scale", "")
        If sc = "" OrElse m_Scale Is Nothing Then Return False
        Return Array.IndexOf(sc.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries), m_Scale.Version.Firmware_Name) < 0
    End Function

    Private Sub LoadNodes(ByVal parent As Xml.XmlNode, ByVal cat As CategoryInfo, ByVal arealoc As SETUP_AREA_LOCATION, ByVal catrep As String)
        For Each node As Xml.XmlNode In parent.ChildNodes
            If Not TypeOf node Is Xml.XmlElement OrElse OtherScale(node) Then Continue For
            Select Case node.Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
                Case "CATEGORY"
                    ' A category with num="N" is loaded N times, named "name 1" to "name N"; its
                    ' elements carry "count/index" after the last backslash of
                    ' CategoryRepetitions.
                    Dim name As String = Attribute(node, "name", "")
                    Dim num As Integer = CInt(Attribute(node, "num", "1"))
                    If num > 1 Then
                        Dim first_id As Integer = SetupElement.CurrentXmlElementID
                        For r As Integer = 1 To num
                            SetupElement.CurrentXmlElementID = first_id
                            LoadNodes(node, cat.Child(node, name & " " & r.ToString), arealoc, catrep & "\" & num.ToString & "/" & r.ToString)
                        Next
                    Else
                        LoadNodes(node, cat.Child(node, name), arealoc, catrep)
                    End If
                Case "UNION"
                    ' Every member starts at the same location; the union takes the room of its
                    ' largest member.
                    Dim start As Integer = SetupElement.CurrentLocation
                    Dim union_end As Integer = start
                    For Each member As Xml.XmlNode In node.ChildNodes
                        If Not TypeOf member Is Xml.XmlElement OrElse OtherScale(member) Then Continue For
                        SetupElement.CurrentLocation = start
                        For Each e As SetupElement In LoadElement(DirectCast(member, Xml.XmlElement), cat, arealoc, catrep)
                            e.Union = True
                        Next
                        If SetupElement.CurrentLocation > union_end Then union_end = SetupElement.CurrentLocation
                    Next
                    SetupElement.CurrentLocation = union_end
                Case Else
                    LoadElement(DirectCast(node, Xml.XmlElement), cat, arealoc, catrep)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Adds the element of one XML node, repeated Number times with Index FIRSTNUM and on.
    ''' </summary>
    Private Function LoadElement(ByVal node As Xml.XmlElement, ByVal cat As CategoryInfo, ByVal arealoc As SETUP_AREA_LOCATION, ByVal catrep As String) As List(Of SetupElement)
        Dim loaded As New List(Of SetupElement)
        Dim first_num As Integer = 1
        If Not node("FIRSTNUM") Is Nothing Then first_num = Integer.Parse(node("FIRSTNUM").InnerText)
        SetupElement.CurrentXmlElementID += 1
        Dim count As Integer = 1
        Dim k As Integer = 0
        While k < count
            Dim e As New SetupElement(node, m_SetupFlashAreaSize, first_num + k, m_Scale, -1, arealoc, True, catrep)
            If k = 0 Then count = Math.Max(1, e.Number)
            e.Category = cat.Path
            e.CatPosition = cat.Position
            e.CatRows = cat.Rows
            e.CatColoumns = cat.Coloumns
            e.CatRow = cat.Row
            e.CatWidth = cat.Width
            e.CatAlign = cat.Align
            e.XmlElementID = SetupElement.CurrentXmlElementID
            Add(e)
            loaded.Add(e)
            k += 1
        End While
        m_LoadedNodes += 1
        If m_TotalNodes > 0 Then RaiseEvent OnProgress(Math.Min(100, m_LoadedNodes * 100 \ m_TotalNodes).ToString + "%")
        Return loaded
    End Function

End Class
