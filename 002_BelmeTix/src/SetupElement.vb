''' <summary>
''' This class contains all elements of a scale as a property listed inside the XmlNode
''' </summary>
''' <remarks></remarks>
Public Class SetupElement
    ''' <summary>
    ''' LoadNode starts every element at OIML_DEFAULT. An OIML tag whose text is exactly "0" gives
    ''' OIML_FALSE, and any other text gives OIML_TRUE.
    ''' </summary>
    Public Enum OIML_STATE
        OIML_DEFAULT
        OIML_TRUE
        OIML_FALSE
    End Enum

    ''' <summary>
    ''' Pairs the value of a "name" attribute with the XML node that first defined that name, so
    ''' later empty nodes carrying the same name can be resolved to it by GetNode.
    ''' </summary>
    Public Class CSharedValues
        Public Name As String
        Public InnerXml As Xml.XmlNode
    End Class
    ''' <summary>
    ''' Shared by every SetupElement and created lazily by GetNode on the first named node that has
    ''' content. Nothing in this class removes entries, and a second definition with the same name
    ''' is ignored, so the first definition loaded wins for the rest of the process.
    ''' </summary>
    Private Shared SharedValues As List(Of CSharedValues)

    Private m_Name As String
    Private m_Prefix As String
    Private m_Description As String
    Private m_ShortName As String
    Private m_Type As String
    ''' <summary>
    ''' Size of the element in bytes inside the setup area. The value -1 means no DIM tag was seen,
    ''' and LoadNode then derives the size from the type.
    ''' </summary>
    Private m_Dimension As Integer
    Private m_FirstNumber As Integer
    Private m_Number As Integer
    Private m_Index As Integer
    ''' <summary>
    ''' LoadNode initialises Max and Min to Integer.MaxValue and Integer.MinValue. The Value setter
    ''' treats exactly those values as "no limit" and skips the range check.
    ''' </summary>
    Private m_Max As Long
    Private m_Min As Long
    Private m_Value As String
    ''' <summary>
    ''' Byte offset of the element inside the setup area. Every byte occupies two characters of the
    ''' shared m_SetupString, so the text position is 2 * (location - m_SkipChars).
    ''' </summary>
    Private m_Location As Integer
    ''' <summary>
    ''' Bit mask for BIT elements, parsed from binary text. For example, "10000000" gives &amp;H80.
    ''' </summary>
    Private m_Mask As Byte
    ''' <summary>
    ''' Access string. CanRead tests its first character for "R", CanWrite tests its second for "W",
    ''' and the exact value "--" hides the element and lets it be skipped beyond the area when
    ''' defaults are set.
    ''' </summary>
    Private m_RW As String
    Private m_Format As String
    Private m_xmlNod As Xml.XmlNode

    ''' <summary>
    ''' Shared running byte offset. Each loaded element without an explicit location starts here and
    ''' then advances it by its Dimension, so elements must be constructed in the order they are
    ''' laid out in the area.
    ''' </summary>
    Public Shared CurrentLocation As Integer
    Public Shared CurrentXmlElementID As Integer

#Region " New Stuff "
    Private m_Category As String
    Private m_Values As SetupValues
    ''' <summary>
    ''' Snapshot of m_Value taken at the end of GetValue and by ChangeReset; Changed compares
    ''' against it.
    ''' </summary>
    Private m_ValueOriginal As String
    ''' <summary>
    ''' Offset text passed to the ByteAsciiEncoding conversions when decoding. ValueString subtracts
    ''' it from bit values before encoding.
    ''' </summary>
    Private m_Addval As String
    Private m_CatPosition As String
    Private m_CatRows As Integer
    Private m_CatRow As Integer
    Private m_CatColoumns As Integer
    Private m_Position As Integer
    Private m_Info As String
    Private m_Html As String
    Private m_AutoHtml As Boolean
    Private m_InfoFont As String
    Private m_Width As Integer
    Private m_CatWidth As Integer
    Private m_CatAlign As TextAlign
    ''' <summary>
    ''' Selects which area the element lives in. Under SetDefault, only SETUP_RAM elements marked
    ''' "--" beyond the area size are skipped in GetValue.
    ''' </summary>
    Private m_SetupAreaLocation As SetupElements.SETUP_AREA_LOCATION
    Private m_SetupField As UFieldSetup
    ''' <summary>
    ''' When True and the element is not modified, ValueString returns the raw bytes it was given
    ''' instead of re-encoding m_Value.
    ''' </summary>
    Private m_Union As Boolean
    ''' <summary>
    ''' Cleared by GetValue and by ValueString whenever the value is re-encoded.
    ''' </summary>
    Private m_Modified As Boolean
    Private m_Oiml As OIML_STATE
    Private m_Link As String
    Private m_Reference As String
    Private m_UnionName As String
    Private m_DefaultValue As String
    ''' <summary>
    ''' Shared switch. While True, GetValue computes a default for each element and writes it into
    ''' m_SetupString before decoding it back.
    ''' </summary>
    Private Shared m_SetDefault As Boolean
    Private Shared lastlen As Integer = 0
    ''' <summary>
    ''' Total size of the area in bytes. It is used by "@[CALCULATE]" dimensions and to find
    ''' elements lying beyond the area in GetValue.
    ''' </summary>
    Private m_AreaSize As Integer
    Private m_IsTLogo As Boolean
    Private m_IsGLogo As Boolean

    ''' <summary>
    ''' Backslash-separated path whose last segment has the form "count/index", for example
    ''' "Group\3/2". GetCategoryDefault and GetCategoryRep read only that last segment.
    ''' </summary>
    Private m_CategoryRepetitions As String = ""
    Private m_SmallerThanDefaultAllowed As Boolean = False
    Private m_BiggerThanDefaultAllowed As Boolean = False
    Private m_TextWidth As Integer = 0
    Private m_MultiElementSeparator As String = " - "
    ''' <summary>
    ''' Stays -1 until a caller assigns an ID through XmlElementID.
    ''' </summary>
    Private m_XmlElementID As Integer = -1
    Private m_NotFound As Boolean = False
    Private m_NotFoundValue As Boolean = False
    Private m_ChangedInterval As Boolean = False
    Private m_Selected As Boolean = False
    Private m_Loading As Boolean = False
#End Region

    ''' <summary>
    ''' Leaves every field at its declared initial value. No XML is parsed, CurrentLocation is not
    ''' advanced and no value is read.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The placement arguments are stored before LoadNode runs, because LoadNode reads m_AreaSize
    ''' for "@[CALCULATE]" and replaces a location of -1 with CurrentLocation. With loadvalue False,
    ''' the running offset is not advanced and no value is read from the setup string.
    ''' </summary>
    Public Sub New(ByVal xmlNode As Xml.XmlElement, ByVal areasize As Integer, ByVal iindex As Integer, ByVal setup_scale As Scale, Optional ByVal loc As Integer = -1, Optional ByVal arealoc As SetupElements.SETUP_AREA_LOCATION = SetupElements.SETUP_AREA_LOCATION.SETUP_FLASH, Optional ByVal loadvalue As Boolean = True, Optional ByVal catrep As String = "")
        m_xmlNod = xmlNode
        m_AreaSize = areasize
        m_Location = loc
        m_Index = iindex
        m_SetupAreaLocation = arealoc
        m_CategoryRepetitions = catrep
        LoadNode(m_xmlNod, loadvalue, setup_scale)
    End Sub

    ''' <summary>
    ''' Returns the shared node referenced by name, registering nodes that define one
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetNode(ByVal node As Xml.XmlNode, ByVal list As List(Of CSharedValues)) As Xml.XmlNode
        ' Children carrying a "name" attribute work as templates. One with content registers
        ' itself under that name, and an empty one is replaced by the registered node. For
        ' example, a filled VALUES name="onoff" is registered, and a later empty VALUES
        ' name="onoff" returns the filled node. Text and comment children have no attribute
        ' collection, and that exception, like any other, is caught so the node comes back
        ' unchanged.
        Dim aNode As Xml.XmlNode = node
        Try
            If (node.Attributes.Count > 0) Then
                Dim iatt As Xml.XmlAttribute = node.Attributes("name")
                If (Not (iatt Is Nothing)) Then
                    Dim lname As String = iatt.Value
                    ' Non-empty content marks a definition. Empty content marks a reference to an
                    ' earlier definition.
                    If (node.InnerXml <> "") Then
                        If (SharedValues Is Nothing) Then SharedValues = New List(Of CSharedValues)
                        Dim found As Boolean = False
                        ' Names are compared case-insensitively through ToLower, so "OnOff" and
                        ' "onoff" are the same entry.
                        For Each i As CSharedValues In SharedValues
                            If (i.Name.ToLower() = lname.ToLower()) Then
                                found = True
                                Exit For
                            End If
                        Next
                        ' A duplicate definition is not added, so the node registered first stays
                        ' the one that references resolve to.
                        If (found = False) Then
                            Dim csh As New CSharedValues()
                            csh.Name = lname
                            csh.InnerXml = node
                            SharedValues.Add(csh)
                        End If
                    Else
                        ' If a reference appears before any definition, SharedValues is still
                        ' Nothing and the loop throws. The catch then returns the empty node
                        ' itself, as it also does when no name matches.
                        For Each i As CSharedValues In SharedValues
                            If (i.Name.ToLower() = lname.ToLower()) Then
                                aNode = i.InnerXml
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return aNode
    End Function
    ''' <summary>
    ''' Resets the element's fields, parses each child tag of the element node, and derives the byte
    ''' size from the type when no DIM was given. It then optionally builds an HTML help page,
    ''' places the element at its byte offset and, when loadvalue is set, reads its value through
    ''' GetValue.
    ''' </summary>
    Private Sub LoadNode(ByVal xmlNode As Xml.XmlElement, ByVal loadvalue As Boolean, ByVal setup_scale As Scale)
        Dim fdx As Integer
        Dim lnode As Xml.XmlNode

        If (xmlNode.NodeType = Xml.XmlNodeType.Element) Then
            ' These resets give every tag its default when absent. m_AutoHtml and the category
            ' fields are not reset here.
            m_Name = ""
            m_Prefix = ""
            m_Type = ""
            m_FirstNumber = 1
            m_Number = 1
            m_Max = Integer.MaxValue
            m_Min = Integer.MinValue
            m_RW = "RW"
            m_Mask = 0
            m_Dimension = -1
            m_Format = ""
            m_Addval = ""
            m_Position = -1
            m_Info = ""
            m_InfoFont = ""
            m_Html = ""
            m_Description = ""
            m_ShortName = ""
            m_Width = -1
            m_Union = False
            m_Modified = False
            m_Oiml = OIML_STATE.OIML_DEFAULT
            m_Link = ""
            m_Reference = ""
            m_UnionName = ""
            m_DefaultValue = ""
            m_IsTLogo = False
            m_IsGLogo = False

            m_SmallerThanDefaultAllowed = False
            m_BiggerThanDefaultAllowed = False
            m_TextWidth = 0
            m_MultiElementSeparator = " - "

            ' A fresh list is created on every load, so VAL entries never accumulate across
            ' reloads or clones.
            m_Values = New SetupValues()
            For Each ilnode As Xml.XmlNode In xmlNode.ChildNodes
                lnode = ilnode

                ' The child is swapped for its shared template when it is a reference. The scale
                ' filter and the tag switch below then act on the template node, including its tag
                ' name and its own scale attribute.
                lnode = GetNode(lnode, SharedValues)

                ' The "scale" attribute is a comma list of firmware names. The child is kept only
                ' if Version.Firmware_Name matches one entry exactly, case-sensitively, through
                ' Array.IndexOf. For example, scale="A,B" keeps the child for firmware "B" and
                ' skips it for "C". Without a scale object or attribute, the child is always kept.
                If (Not setup_scale Is Nothing AndAlso TypeOf lnode Is Xml.XmlElement AndAlso lnode.Attributes.Count > 0 _
                    AndAlso Not lnode.Attributes("scale") Is Nothing) Then

                    ' Does not have this attribute
                    If (Array.IndexOf(lnode.Attributes("scale").Value.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries), setup_scale.Version.Firmware_Name) < 0) Then

                        Continue For
                    End If
                End If

                ' Each tag is parsed inside its own Try. A bad number is logged and leaves that
                ' field at its reset value, while the remaining children are still processed.
                Try
                    Select Case lnode.Name
                        Case "NAME"
                            ' Text after the last ';' becomes the description. For example,
                            ' "Tare;Tare mode" gives Name "Tare" and Description "Tare mode". A
                            ' ';' at position 0 does not split. Without a split, the description
                            ' is cleared, so a DESCRIPTION tag placed before NAME is lost.
                            fdx = lnode.InnerText.LastIndexOf(";")
                            If (fdx > 0) Then
                                m_Description = lnode.InnerText.Substring(fdx + 1)
                                m_Name = lnode.InnerText.Substring(0, fdx)
                            Else
                                m_Name = lnode.InnerText
                                m_Description = ""
                            End If
                        Case "SHORTNAME"
                            m_ShortName = lnode.InnerText
                        Case "PREFIX"
                            m_Prefix = lnode.InnerText
                        Case "DESCRIPTION"
                            m_Description = FilterLanguage(lnode)
                        Case "TYPE"
                            m_Type = lnode.InnerText
                        Case "VALUES"
                            ' Only VAL children are taken, each filtered by the same firmware
                            ' rule, and they are kept in document order. Item(0) later serves as
                            ' the fallback default in GetValue.
                            For Each v As Xml.XmlNode In lnode.ChildNodes

                                If (v.Name = "VAL") Then

                                    If (Not setup_scale Is Nothing AndAlso TypeOf v Is Xml.XmlElement AndAlso v.Attributes.Count > 0 _
                                        AndAlso Not v.Attributes("scale") Is Nothing) Then

                                        ' does not have this attribute
                                        If (Array.IndexOf(v.Attributes("scale").Value.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries), setup_scale.Version.Firmware_Name) < 0) Then

                                            Continue For

                                        End If
                                    End If

                                    m_Values.Add(New SetupValue(v.InnerText))

                                End If
                            Next

                        Case "FIRSTNUM"
                            ' Integer.Parse throws on non-numeric text, which lands in the catch
                            ' below and is logged.
                            m_FirstNumber = Integer.Parse(lnode.InnerText)
                        Case "NUM"
                            m_Number = Integer.Parse(lnode.InnerText)
                        Case "MAX"
                            ' MAX accepts the full Long range, while MIN is parsed as Integer. MIN
                            ' text outside the Integer range throws, is logged and leaves
                            ' Integer.MinValue.
                            m_Max = Long.Parse(lnode.InnerText)
                        Case "MIN"
                            m_Min = Integer.Parse(lnode.InnerText)
                        Case "RW"
                            m_RW = lnode.InnerText
                        Case "LINK"
                            m_Link = lnode.InnerText
                        Case "REFERENCE"
                            m_Reference = lnode.InnerText
                        Case "UNINNAME"
                            m_UnionName = lnode.InnerText
                        Case "OIML"
                            ' Only the exact text "0" maps to OIML_FALSE. Any other text,
                            ' including an empty one, maps to OIML_TRUE.
                            m_Oiml = IIf(lnode.InnerText = "0", OIML_STATE.OIML_FALSE, OIML_STATE.OIML_TRUE)
                        Case "MASK"
                            ' Base-2 parse: "00000100" gives 4. Text that is not binary, or whose
                            ' value exceeds 255, throws and is logged.
                            m_Mask = Convert.ToByte(lnode.InnerText, 2)
                        Case "DIM"
                            ' "@[CALCULATE]" takes the rest of the area from the running offset.
                            ' For example, area size 100 with CurrentLocation 60 gives 40 bytes.
                            ' The type defaults to char only if no TYPE tag came earlier, and a
                            ' later TYPE tag still overrides it.
                            If (lnode.InnerText = "@[CALCULATE]") Then
                                m_Dimension = m_AreaSize - CurrentLocation
                                If (m_Type = "") Then m_Type = "char"
                            Else
                                ' An explicit size means the type-based sizing after the loop is
                                ' skipped.
                                m_Dimension = Integer.Parse(lnode.InnerText)
                            End If

                        Case "FORMAT"
                            m_Format = lnode.InnerText
                        Case "ADDVAL"
                            m_Addval = lnode.InnerText
                        Case "POS"
                            m_Position = Integer.Parse(lnode.InnerText)
                        Case "INFO"
                            m_Info = FilterLanguage(lnode)
                            ' Tabs are removed so XML indentation inside the info text does not
                            ' reach the display.
                            m_Info = m_Info.Replace(ControlChars.Tab, "")
                            If (lnode.Attributes.Count > 0) Then
                                Try
                                    ' The font attribute is optional. If it is absent, the lookup
                                    ' returns Nothing, .Value throws and the font falls back to
                                    ' "".
                                    m_InfoFont = (lnode.Attributes("font").Value)
                                Catch ex As Exception
                                    m_InfoFont = ""
                                End Try
                            End If
                        Case "HTML"
                            m_Html = FilterLanguageHtml(lnode)
                        Case "AUTOHTML"
                            ' Only "y" in any case enables AUTOHTML. Other text leaves the flag as
                            ' it already was.
                            If (lnode.InnerText.ToLower() = "y") Then
                                m_AutoHtml = True
                            End If
                        Case "WIDTH"
                            ' Text is converted implicitly to Integer. Non-numeric width text
                            ' throws and is logged, keeping -1.
                            m_Width = lnode.InnerText
                        Case "SMALLER"

                            ' "Y" in any case allows values below the default. No tag sets
                            ' BiggerThanDefaultAllowed here, so after loading it stays False.
                            If (lnode.InnerText.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "Y") Then
                                m_SmallerThanDefaultAllowed = True
                            Else
                                m_SmallerThanDefaultAllowed = False
                            End If

                        Case "MULTISEP"
                            m_MultiElementSeparator = lnode.InnerText

                        ' The raw default is stored as is. GetValue treats "-" as "keep the bytes
                        ' already in the setup string" and splits other text per repetition and
                        ' index.
                        Case "DEFAULT"
                            m_DefaultValue = lnode.InnerText


                    End Select
                Catch ex As Exception
                    ' Missing mandatory command
                    MMain.CommunicationLog.WriteLine("Error parsing file setup XML: " + ex.Message)
                End Try
            Next

            ' The type text is uppercased, stripped of "SIGNED" and "UN", and trimmed, so
            ' "unsigned long" becomes "LONG" and gives 4 bytes. An unrecognised type keeps -1,
            ' which neither advances the running offset nor yields a value.
            If (m_Dimension = -1) Then
                Select Case m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture).Replace("SIGNED", "").Replace("UN", "").Trim()
                    Case "INT", "UNSIGNED INT"
                        m_Dimension = 2
                    Case "LONG", "UNSIGNED LONG", "FLOAT"
                        m_Dimension = 4
                    Case "LONG LONG", "UNSIGNED LONG LONG", "DOUBLE"
                        m_Dimension = 8
                    Case "BYTE", "UNSIGNED BYTE", "SIGNED BYTE"
                        m_Dimension = 1
                    Case "CHAR", "UNSIGNED CHAR", "SIGNED CHAR"
                        ' For character strings, NUM is the string length. For example, NUM 16
                        ' gives Dimension 16, and Number is then reset to 1 so the element counts
                        ' as one string.
                        m_Dimension = m_Number
                        m_Number = 1
                    ' A bit takes no bytes of its own; its byte is shared with the other masks at
                    ' the same location.
                    Case "BIT"
                        m_Dimension = 0
                        m_Number = 1
                    ' Logo types get fixed byte sizes and set the matching flag that callers can
                    ' test through IsTLogo and IsGLogo.
                    Case "LOGO"
                        m_Dimension = 49
                        m_IsTLogo = True
                    Case "GLOGO"
                        m_Dimension = 641
                        m_IsGLogo = True
                End Select
            End If

            ' The page starts with a fixed style for a bordered table, followed by the HTML text,
            ' or the info text when no HTML tag exists. It then adds one table row per VAL, with
            ' an anchor carrying the value in a "value" attribute and an onclick that returns
            ' false so the link does not navigate.
            If (m_AutoHtml) Then
                Dim shtml As String = ""
                shtml = "<style type=""text/css"">table {border-collapse:collapse;border:1px solid black;}th, td {border:1px solid black;padding:3px}</style>"
                If (m_Html <> "") Then
                    shtml = shtml + m_Html
                Else
                    shtml = shtml + m_Info
                End If

                If (Not m_Values Is Nothing AndAlso m_Values.Count > 0) Then
                    shtml = shtml + "<table>"

                    For Each val As SetupValue In m_Values
                        Dim lal As String
                        lal = String.Format("<A href=""insert"" value=""{0}"" class=""insert"" onclick=""return false;"">", val.Value)

                        shtml = shtml + "<tr><td>" + lal + val.Text + "</A></td></tr>"
                    Next

                    shtml = shtml + "</table>"
                End If

                m_Html = shtml
            End If


            ' A location of -1 from the constructor means "next free byte". An explicit location,
            ' as Clone passes, is kept.
            If (m_Location < 0) Then m_Location = CurrentLocation
            ' Elements with bytes advance the offset by their size. Bit elements advance it by one
            ' only when their mask includes &H80. So masks 1, 2, ... at offset 10 all share byte
            ' 10, and the &H80 member moves the offset to 11 for whatever follows.
            If (loadvalue) Then
                If (m_Dimension > 0) Then
                    CurrentLocation += m_Dimension
                ElseIf (m_Mask And &H80) <> 0 Then
                    ' bit mask location is a Bit Mask:
                    CurrentLocation += 1
                End If

                GetValue()
            End If


        Else
            ' The constructor expects an element node; any other node type ends construction with
            ' this exception.
            Throw New ApplicationException("Xml Node is necessary!")
        End If
    End Sub

    ''' <summary>
    ''' Shared location of the previous GetValue call on any element. It tells a bit element whether
    ''' it is on the same byte as the previous one.
    ''' </summary>
    Private Shared m_LastLocation As Integer = -1
    ''' <summary>
    ''' Shared count of bytes beyond the area that were not stored in m_SetupString while writing
    ''' defaults. It is subtracted from every later offset and reset to 0 by any element inside the
    ''' area.
    ''' </summary>
    Private Shared m_SkipChars As Integer
    ''' <summary>
    ''' Shared OR of the masks of skipped bit elements on the current byte. When it reaches
    ''' &amp;HFF, the whole byte counts as skipped.
    ''' </summary>
    Private Shared m_SkippedMasks As Byte = 0
    ''' <summary>
    ''' Uses the last '\' segment "count/index" of the category repetitions. When count &gt; 1 and
    ''' index &gt; 0, the default is split on ';' and the index-th part (1-based) is returned,
    ''' provided there are at least two parts and enough of them. For example, "Tare\3/2" with
    ''' default "0;5;9" returns "5". Otherwise the whole default is returned.
    ''' </summary>
    Private Function GetCategoryDefault() As String
        Dim cvals As String = m_DefaultValue
        Dim catall() As String = If(m_CategoryRepetitions Is Nothing, New String() {""}, m_CategoryRepetitions.Split("\"c))
        If (catall.Length > 1) Then
            Dim catr As String = catall(catall.Length - 1)
            Dim catrr() As String = catr.Split("/"c)
            Dim catr1 As Integer
            Dim catr2 As Integer
            If catrr.Length = 2 AndAlso Integer.TryParse(catrr(0), catr1) AndAlso Integer.TryParse(catrr(1), catr2) AndAlso catr1 > 1 AndAlso catr2 > 0 Then
                Dim mulparams() As String = cvals.Split(";"c)
                If (mulparams.Length > 1 AndAlso catr2 <= mulparams.Length) Then
                    cvals = mulparams(catr2 - 1)
                End If
            End If
        End If
        Return cvals
    End Function

    ''' <summary>
    ''' Reads the same "count/index" segment. With getindex True, it returns the index only when
    ''' count &gt; 1 and index &gt; 0, otherwise 1. With getindex False, it returns the count as
    ''' parsed. For example, "A\B\4/3" gives 3 or 4, while text without '\' or with non-numeric
    ''' parts gives 1.
    ''' </summary>
    Public Shared Function GetCategoryRep(ByVal catrepetitions As String, ByVal getindex As Boolean) As Integer
        Dim catp As Integer = 1
        Dim catall() As String = If(catrepetitions Is Nothing, New String() {""}, catrepetitions.Split("\"c))
        If (catall.Length > 1) Then
            Dim catr As String = catall(catall.Length - 1)
            Dim catrr() As String = catr.Split("/"c)
            Dim catr1 As Integer
            Dim catr2 As Integer
            If catrr.Length = 2 AndAlso Integer.TryParse(catrr(0), catr1) AndAlso Integer.TryParse(catrr(1), catr2) Then

                If getindex Then
                    If catr1 > 1 AndAlso catr2 > 0 Then
                        catp = catr2
                    End If
                Else
                    catp = catr1
                End If
            End If
        End If

        Return catp
    End Function

    ''' <summary>
    ''' Reads the element from the shared hex string at character position 2 * (location -
    ''' m_SkipChars). Under SetDefault, it first pads the string, picks a default, encodes that
    ''' default with ValueString and splices it in, then decodes it back the normal way. It finishes
    ''' by taking the original-value snapshot and clearing Modified, and any exception leaves the
    ''' value as "".
    ''' </summary>
    Public Sub GetValue()
        Dim str As String
        Dim sval As String
        Dim ssett As String

        Try
            ' A non-bit element with no bytes has nothing to read. This Return also skips the
            ' snapshot at the end, so the previous value and Modified state are kept.
            If (m_Dimension = 0) AndAlso m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "BIT" Then
                Return
            End If

            ' Skipped masks accumulate only across consecutive bit elements on the same byte;
            ' anything else starts a fresh set.
            If (m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "BIT" OrElse m_Location <> m_LastLocation) Then
                m_SkippedMasks = 0
            End If

            ' This branch covers elements beyond the area. Under SetDefault, RAM elements marked
            ' "--" are not stored, and their bytes are added to m_SkipChars. For example, with
            ' area size 100, a 4-byte element at 100 sets the skip to 4, so the element at 104 is
            ' read at character 200.
            If (m_AreaSize > 0 AndAlso m_Location >= m_AreaSize) Then

                If (m_SetDefault AndAlso (m_RW = "--" OrElse _
                                          m_SetupAreaLocation <> SetupElements.SETUP_AREA_LOCATION.SETUP_RAM)) Then
                    Dim skpconsumed As Boolean = False
                    If (m_RW = "--" AndAlso m_SetupAreaLocation = SetupElements.SETUP_AREA_LOCATION.SETUP_RAM) Then
                        If (m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "BIT") Then
                            If (m_LastLocation = m_Location) Then
                                m_SkippedMasks = (m_SkippedMasks Or m_Mask)
                            Else
                                m_SkippedMasks = m_Mask
                            End If
                            ' A skipped bit byte is consumed only when the &H80 member arrives on
                            ' the same byte and all eight bits were skipped, giving an OR of &HFF.
                            If (m_LastLocation = m_Location) AndAlso (m_Mask And &H80) > 0 AndAlso m_SkippedMasks = &HFF Then
                                m_SkipChars += 1
                                skpconsumed = True
                            End If
                        Else
                            m_SkipChars += m_Dimension
                            skpconsumed = True
                        End If
                    End If

                    ' The location is recorded even for skipped elements, so the next bit on the
                    ' same byte can continue the mask accumulation.
                    m_LastLocation = m_Location

                    If (skpconsumed) Then
                        Return
                    End If

                End If
            Else
                m_SkipChars = 0
            End If

            m_LastLocation = m_Location

            ' Without setup data and outside default mode, there is nothing to decode, and the
            ' value becomes "".
            If ((Not m_SetupString Is Nothing AndAlso (m_SetupString.Length > 0)) OrElse m_SetDefault) Then
                Select Case m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "BIT"
                        If m_SetDefault Then

                            ' Pads with '0' so the string covers this byte. For example, at
                            ' location 5 with no skip and an 8-character string, 4 characters are
                            ' added to reach 12.
                            Dim ladd As Integer = 2 * (m_Location) + 2 - m_SetupString.Length - (2 * m_SkipChars)
                            If (ladd > 0) Then
                                m_SetupString = m_SetupString + (New String("0"c, ladd))
                            End If
                            ' Index is the 1-based repetition number. Zero or less is treated as
                            ' the first entry.
                            Dim ipos As Integer = m_Index - 1
                            If ipos < 0 Then ipos = 0
                            ' "-" keeps the bit as currently stored instead of forcing a default.
                            If (m_DefaultValue = "-") Then
                                m_Value = ByteAsciiEncoding.BytesToBit(m_SetupString.Substring((m_Location - m_SkipChars) * 2, 2), m_Mask, m_Addval).ToString()
                            Else
                                If (m_DefaultValue <> "") Then
                                    ' The per-repetition default is split on ','. For example,
                                    ' "0,1,1" gives "1" for index 3, the last entry "1" for index
                                    ' 5, and a single value serves every index.
                                    Dim cvals As String = GetCategoryDefault()
                                    Dim mulparams() As String = cvals.Split(","c)
                                    If mulparams.Length > 1 Then
                                        If mulparams.Length > ipos Then
                                            m_Value = mulparams(ipos)
                                        Else
                                            m_Value = mulparams(mulparams.Length - 1)
                                        End If
                                    Else
                                        m_Value = cvals
                                    End If
                                Else
                                    ' Without a DEFAULT, the first VAL is used, then Min when it
                                    ' is not negative, and otherwise "0".
                                    If (Not m_Values Is Nothing AndAlso m_Values.Count > 0) Then
                                        m_Value = m_Values.Item(0).Value
                                    Else
                                        If (m_Min >= 0) Then
                                            m_Value = m_Min.ToString()
                                        Else
                                            m_Value = "0"
                                        End If
                                    End If
                                End If
                            End If

                            ' insert the text within string
                            sval = Me.ValueString(m_SetupString.Substring(2 * (m_Location - m_SkipChars), 2))
                            ' The byte is rebuilt as prefix + encoded byte + remainder. The
                            ' remainder is kept only when the string extends past this byte.
                            ssett = m_SetupString.Substring(0, 2 * (m_Location - m_SkipChars))
                            If (m_SetupString.Length >= (2 * (m_Location - m_SkipChars) + 2 + 1)) Then
                                str = m_SetupString.Substring(2 * (m_Location - m_SkipChars) + 2)
                            Else
                                str = ""
                            End If

                            m_SetupString = ssett + sval + str

                        End If

                        ' Decoding runs in both modes, so Value always reflects what is now in the
                        ' string.
                        m_Value = ByteAsciiEncoding.BytesToBit(m_SetupString.Substring((m_Location - m_SkipChars) * 2, 2), m_Mask, m_Addval).ToString()
                    Case "CHAR"
                        If m_SetDefault Then

                            ' Padding covers the whole string length, not just one byte.
                            Dim ladd As Integer = 2 * (m_Location) + (2 * m_Dimension) - m_SetupString.Length - (2 * m_SkipChars)
                            If (ladd > 0) Then
                                m_SetupString = m_SetupString + (New String("0"c, ladd))
                            End If

                            Dim ipos As Integer = m_Index - 1
                            If ipos < 0 Then ipos = 0
                            If (m_DefaultValue = "-") Then
                                m_Value = ByteAsciiEncoding.BytesToString(m_SetupString.Substring((m_Location - m_SkipChars) * 2, m_Dimension * 2))
                            Else
                                If (m_DefaultValue <> "") Then
                                    Dim cvals As String = GetCategoryDefault()

                                    Dim mulparams() As String = cvals.Split(","c)
                                    If mulparams.Length > 1 Then
                                        If mulparams.Length > ipos Then
                                            m_Value = mulparams(ipos)
                                        Else
                                            m_Value = mulparams(mulparams.Length - 1)
                                        End If
                                    Else
                                        m_Value = cvals
                                    End If
                                Else
                                    If (Not m_Values Is Nothing AndAlso m_Values.Count > 0) Then
                                        m_Value = m_Values.Item(0).Value
                                    Else
                                        If (m_Min >= 0) Then
                                            m_Value = m_Min.ToString()
                                        Else
                                            ' Unlike the numeric branches, a character string with
                                            ' no default and a negative Min becomes "" instead of
                                            ' "0".
                                            m_Value = ""
                                        End If
                                    End If
                                End If
                            End If

                            ' insert the text within string
                            sval = ValueString(m_SetupString.Substring(2 * (m_Location - m_SkipChars), 2 * m_Dimension))
                            ssett = m_SetupString.Substring(0, 2 * (m_Location - m_SkipChars))
                            If (m_SetupString.Length >= (2 * (m_Location - m_SkipChars) + 2 * m_Dimension + 1)) Then
                                str = m_SetupString.Substring(2 * (m_Location - m_SkipChars) + 2 * m_Dimension)
                            Else
                                str = ""
                            End If

                            m_SetupString = ssett + sval + str

                        End If

                        ' Decodes the full Dimension bytes as text.
                        m_Value = ByteAsciiEncoding.BytesToString(m_SetupString.Substring((m_Location - m_SkipChars) * 2, m_Dimension * 2))
                    Case Else

                        If m_SetDefault Then

                            ' The same padding as for char strings, covering all bytes of the
                            ' number.
                            Dim ladd As Integer = 2 * (m_Location) + (2 * m_Dimension) - m_SetupString.Length - (2 * m_SkipChars)
                            If (ladd > 0) Then
                                m_SetupString = m_SetupString + (New String("0"c, ladd))
                            End If

                            Dim ipos As Integer = m_Index - 1
                            If ipos < 0 Then ipos = 0
                            If (m_DefaultValue = "-") Then
                                ' For logos, "-" does not read the stored image. It yields 2 *
                                ' Dimension zero characters, for example 98 for a 49-byte logo.
                                If m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "LOGO" OrElse m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "GLOGO" Then
                                    m_Value = New String("0"c, 2 * m_Dimension)
                                Else
                                    m_Value = ByteAsciiEncoding.BytesToNumber(m_SetupString.Substring((m_Location - m_SkipChars) * 2, m_Dimension * 2), m_Addval).ToString()
                                End If
                            Else
                                If (m_DefaultValue <> "") Then

                                    Dim cvals As String = GetCategoryDefault()
                                    Dim mulparams() As String = cvals.Split(","c)
                                    If mulparams.Length > 1 Then
                                        If mulparams.Length > ipos Then
                                            m_Value = mulparams(ipos)
                                        Else
                                            m_Value = mulparams(mulparams.Length - 1)
                                        End If
                                    Else
                                        m_Value = cvals
                                    End If
                                Else


                                    If (Not m_Values Is Nothing AndAlso m_Values.Count > 0) Then
                                        m_Value = m_Values.Item(0).Value
                                    Else

                                        If (m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "LOGO" OrElse m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "GLOGO") Then
                                            m_Value = New String("0"c, 2 * m_Dimension)
                                        ElseIf (m_Min >= 0) Then
                                            m_Value = m_Min.ToString()
                                        Else
                                            m_Value = "0"
                                        End If

                                    End If
                                End If
                            End If

                            ' insert the text within string
                            sval = ValueString(m_SetupString.Substring(2 * (m_Location - m_SkipChars), 2 * m_Dimension))
                            ssett = m_SetupString.Substring(0, 2 * (m_Location - m_SkipChars))
                            Dim testlen As Integer = ssett.Length
                            If (m_SetupString.Length >= (2 * (m_Location - m_SkipChars) + 2 * m_Dimension + 1)) Then
                                str = m_SetupString.Substring(2 * (m_Location - m_SkipChars) + 2 * m_Dimension)
                            Else
                                str = ""
                            End If

                            m_SetupString = ssett + sval + str

                        End If

                        ' Integers with a format are shown either in hex ("X" in any case) or with
                        ' fixed decimals. With ".2", the raw value 1234 becomes "12.34", and 5 is
                        ' padded to "005" and becomes "0.05". Any other format shows the plain
                        ' number.
                        If m_Format <> "" AndAlso (m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "FLOAT" AndAlso m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "DOUBLE") Then

                            Select Case m_Format.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                                Case "X"
                                    m_Value = Hex(ByteAsciiEncoding.BytesToNumber(m_SetupString.Substring(2 * (m_Location - m_SkipChars), m_Dimension * 2), m_Addval))
                                Case Else
                                    m_Value = ByteAsciiEncoding.BytesToNumber(m_SetupString.Substring(2 * (m_Location - m_SkipChars), m_Dimension * 2), m_Addval).ToString()
                                    If (m_Format.Substring(0, 1) = ".") Then
                                        Dim divs As Integer = Integer.Parse(m_Format.Substring(1))
                                        Do While (m_Value.Length < (divs + 1))
                                            m_Value = "0" + m_Value
                                        Loop
                                        Dim irv As String = m_Value
                                        m_Value = irv.Substring(0, irv.Length - divs) + "." + irv.Substring(irv.Length - divs)
                                    End If
                            End Select

                        Else
                            ' Logos keep their bytes as raw hex text.
                            If m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "LOGO" OrElse m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "GLOGO" Then

                                m_Value = m_SetupString.Substring(2 * (m_Location - m_SkipChars), m_Dimension * 2)

                            ElseIf m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "FLOAT" OrElse m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "DOUBLE" Then

                                ' With a ".n" format, the decoded float is scaled by 10^n and
                                ' rounded to Integer by CInt, then split into integer and
                                ' zero-padded fraction. For example, 3.14159 with ".2" gives 314,
                                ' which yields "3.14".
                                Dim buff As String = m_SetupString.Substring(2 * (m_Location - m_SkipChars), m_Dimension * 2)
                                If m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "FLOAT" Then
                                    m_Value = ByteAsciiEncoding.BytesToFloatNumber(buff).ToString()
                                Else
                                    m_Value = ByteAsciiEncoding.BytesToDoubleNumber(buff).ToString()
                                End If

                                If m_Format <> "" AndAlso (m_Format.Substring(0, 1) = ".") Then

                                    Dim divs As Integer = Integer.Parse(m_Format.Substring(1))

                                    Dim idivider = Math.Pow(10.0R, divs)

                                    Dim vfloat As Integer = CInt((If(m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "FLOAT", CDbl(ByteAsciiEncoding.BytesToFloatNumber(buff)), ByteAsciiEncoding.BytesToDoubleNumber(buff)) * idivider))

                                    m_Value = (vfloat \ CInt(Math.Pow(10.0R, divs))).ToString() + "."

                                    Dim irm As String = (vfloat Mod Math.Pow(10, divs)).ToString()
                                    Do While (irm.Length < divs)
                                        irm = "0" + irm
                                    Loop

                                    m_Value += irm
                                End If

                            Else

                                ' Plain integers are decoded as signed only when Min is negative.
                                m_Value = ByteAsciiEncoding.BytesToNumber(m_SetupString.Substring(2 * (m_Location - m_SkipChars), m_Dimension * 2), m_Addval, (m_Min < 0)).ToString()

                            End If
                        End If

                End Select
            Else

                m_Value = ""

            End If
        Catch ex As Exception

            m_Value = ""

        End Try

        ' The freshly read value becomes the baseline, so Changed is False right after loading.
        m_ValueOriginal = m_Value
        m_Modified = False

    End Sub

#Region " Properties "
    ''' <summary>
    ''' Shared hex text of the whole setup area, two characters per byte. Every element reads from
    ''' it, and in default mode GetValue pads and rewrites it.
    ''' </summary>
    Private Shared m_SetupString As String = ""

    ''' <summary>
    ''' Returns the location
    ''' </summary>
    Public Property Location() As Integer
        Get
            Return m_Location
        End Get
        Set(ByVal Value As Integer)
            ' Moving the element re-reads its value from the new offset. Setting the same location
            ' does nothing.
            If (Value <> m_Location) Then
                m_Location = Value
                GetValue()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Moves the element without re-reading its value.
    ''' </summary>
    Public Property NewLocation() As Integer
        Get
            Return m_Location
        End Get
        Set(ByVal Value As Integer)
            m_Location = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Modified state
    ''' </summary>
    Public Property Modified() As Boolean
        Get
            Return m_Modified
        End Get
        Set(ByVal Value As Boolean)
            m_Modified = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Oiml State
    ''' </summary>
    Public Property Oiml() As OIML_STATE
        Get
            Return m_Oiml
        End Get
        Set(ByVal Value As OIML_STATE)
            m_Oiml = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns true is Union element
    ''' </summary>
    Public Property Union() As Boolean
        Get
            Return m_Union
        End Get
        Set(ByVal Value As Boolean)
            m_Union = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Category
    ''' </summary>
    Public Property Category() As String
        Get
            Return m_Category
        End Get
        Set(ByVal Value As String)
            m_Category = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns Columns of the category
    ''' </summary>
    Public Property CatColoumns() As Integer
        Get
            Return m_CatColoumns
        End Get
        Set(ByVal Value As Integer)
            m_CatColoumns = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns rows of the category
    ''' </summary>
    Public Property CatRows() As Integer
        Get
            Return m_CatRows
        End Get
        Set(ByVal Value As Integer)
            m_CatRows = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the row of the category for this element
    ''' </summary>
    Public Property CatRow() As Integer
        Get
            Return m_CatRow
        End Get
        Set(ByVal Value As Integer)
            m_CatRow = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Category position of this element
    ''' </summary>
    Public Property CatPosition() As String
        Get
            Return m_CatPosition
        End Get
        Set(ByVal Value As String)
            m_CatPosition = Value
        End Set
    End Property
    ''' <summary>
    ''' Return the Category Width for this element
    ''' </summary>
    Public Property CatWidth() As Integer
        Get
            Return m_CatWidth
        End Get
        Set(ByVal Value As Integer)
            m_CatWidth = Value
        End Set
    End Property
    Public Enum TextAlign
        ALIGN_LEFT
        ALIGN_CENTER
        ALIGN_RIGHT
    End Enum
    ''' <summary>
    ''' Returns the Category align for this element
    ''' </summary>
    Public Property CatAlign() As TextAlign
        Get
            Return m_CatAlign
        End Get
        Set(ByVal Value As TextAlign)
            m_CatAlign = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Name of the Element
    ''' </summary>
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Prefix of the Element
    ''' </summary>
    Public Property Prefix() As String
        Get
            Return m_Prefix
        End Get
        Set(ByVal Value As String)
            m_Prefix = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Description of the Element
    ''' </summary>
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Short Name of the Element
    ''' </summary>
    Public Property ShortName() As String
        Get
            Return m_ShortName
        End Get
        Set(ByVal Value As String)
            m_ShortName = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns the Type of the Element
    ''' </summary>
    Public Property Type() As String
        Get
            Return m_Type
        End Get
        Set(ByVal Value As String)
            m_Type = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Dimension for the element
    ''' </summary>
    Public Property Dimension() As Integer
        Get
            Return m_Dimension
        End Get
        Set(ByVal Value As Integer)
            m_Dimension = Value
        End Set
    End Property
    ''' <summary>
    ''' Return the Number of element
    ''' </summary>
    Public Property Number() As Integer
        Get
            Return m_Number
        End Get
        Set(ByVal Value As Integer)
            m_Number = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the First number of element
    ''' </summary>
    Public Property FirstNumber() As Integer
        Get
            Return m_FirstNumber
        End Get
        Set(ByVal Value As Integer)
            m_FirstNumber = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Index of the element
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Max for Cursor incrementor
    ''' </summary>
    Public Property Max() As Long
        Get
            Return m_Max
        End Get
        Set(ByVal Value As Long)
            m_Max = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the Min for Cursor Decrementor
    ''' </summary>
    Public Property Min() As Long
        Get
            Return m_Min
        End Get
        Set(ByVal Value As Long)
            m_Min = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the byte Mask for bit setting
    ''' </summary>
    Public Property Mask() As Integer
        Get
            Return m_Mask
        End Get
        Set(ByVal Value As Integer)
            m_Mask = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns True if the element is writeable
    ''' </summary>
    Public ReadOnly Property CanWrite() As Boolean
        Get
            ' Needs at least two characters. For example, "RW" and "-W" are writable, while "R"
            ' and "R-" are not.
            If IsNothing(m_RW) OrElse (Not (m_RW.Length > 1)) Then
                Return False
            End If
            Return (m_RW.Substring(1, 1).ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "W")
        End Get
    End Property
    ''' <summary>
    ''' Returns true if the element is readeable
    ''' </summary>
    Public ReadOnly Property CanRead() As Boolean
        Get
            If (IsNothing(m_RW)) OrElse (Not (m_RW.Length > 0)) Then
                Return False
            End If
            Return (m_RW.Substring(0, 1).ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "R")
        End Get
    End Property


    ''' <summary>
    ''' Returns true if object does not contain "--"
    ''' </summary>
    Public ReadOnly Property Visible() As Boolean
        Get
            ' Only the exact text "--" hides the element. Other combinations, such as "R-", stay
            ' visible.
            Return Not (m_RW = "--")
        End Get
    End Property

    ''' <summary>
    ''' Returns the list of position/value
    ''' </summary>
    Public Property Values() As SetupValues
        Get
            Return m_Values
        End Get
        Set(ByVal Value As SetupValues)
            m_Values = Value
        End Set
    End Property

    ''' <summary>
    ''' The format is the '\'-separated path with a final "count/index" segment read by
    ''' GetCategoryDefault and GetCategoryRep.
    ''' </summary>
    Public Property CategoryRepetitions() As String
        Get
            Return m_CategoryRepetitions
        End Get
        Set(ByVal Value As String)
            m_CategoryRepetitions = Value
        End Set
    End Property

    Public Property XmlElementID() As Integer
        Get
            Return m_XmlElementID
        End Get
        Set(ByVal value As Integer)
            m_XmlElementID = value
        End Set
    End Property

    ''' <summary>
    ''' Return the textstring of the element
    ''' </summary>
    Default Public ReadOnly Property ValueString(ByVal SetupString As String, Optional ByVal usevalue As String = "") As String
        Get
            ' Encodes m_Value, or usevalue when non-empty, into the hex bytes for this element,
            ' given the element's current bytes in SetupString. A union element that is not
            ' modified returns the override or the given bytes untouched, and "0" comes back when
            ' there is neither a value nor an override.
            Dim sval As String
            If ((Not m_Value Is Nothing) OrElse (Not (usevalue = ""))) Then
                If (m_Union) And (Not m_Modified) Then
                    If (Not (usevalue = "")) Then
                        sval = usevalue
                    Else
                        sval = SetupString
                    End If
                Else

                    ' Re-encoding counts as consuming the modification, so the flag is cleared
                    ' here.
                    m_Modified = False
                    Select Case m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                        Case "BIT"
                            ' Keeps the bits outside the mask: with mask &H04, the current byte is
                            ' ANDed with &HFB. The masked pattern from BitToBytes for the new
                            ' value is then added in, after Addval is subtracted from it.
                            Dim sb As Integer = ByteAsciiEncoding.BytesToNumber(SetupString, "") And (Not m_Mask And &HFF)
                            Dim iv As String = m_Value
                            If (Not (usevalue = "")) Then
                                iv = usevalue
                            End If
                            If (m_Addval <> "") Then
                                Dim si As Integer = CInt(iv)
                                si = si - CInt(m_Addval)
                                iv = si.ToString()
                            End If
                            sval = ByteAsciiEncoding.NumberToBytes(sb + CInt(ByteAsciiEncoding.BitToBytes(CByte(iv), m_Mask)), 1)
                        Case "CHAR"
                            If (Not (usevalue = "")) Then
                                ' Character strings are encoded to exactly Dimension bytes by
                                ' StringToBytes.
                                sval = ByteAsciiEncoding.StringToBytes(usevalue, m_Dimension)
                            Else
                                sval = ByteAsciiEncoding.StringToBytes(m_Value, m_Dimension)
                            End If
                        Case "LOGO", "GLOGO"
                            If (Not (usevalue = "")) Then
                                sval = usevalue
                            Else
                                sval = m_Value
                            End If
                        Case Else

                            Dim iv As String = m_Value

                            If (Not (usevalue = "")) Then
                                iv = usevalue
                            End If

                            ' Reverses the fixed-decimal display by truncating extra decimals,
                            ' removing the point and padding with zeros. With ".2", "12.3" becomes
                            ' "1230", "1.239" becomes "123" (truncated, not rounded) and "7"
                            ' becomes "700".
                            If (m_Format <> "") AndAlso (m_Format.Substring(0, 1) = ".") AndAlso (m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "FLOAT") AndAlso (m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "DOUBLE") Then

                                Dim divs As Integer = CInt(m_Format.Substring(1))

                                Dim idp As Integer = InStr(iv, ".")
                                Dim fracs As Integer = 0
                                If (idp > 0) Then

                                    If (iv.Length - idp) > divs Then
                                        Dim icut As Integer = (idp + divs)
                                        iv = iv.Substring(0, icut)
                                    End If

                                    fracs = iv.Length - idp
                                    iv = iv.Substring(0, idp - 1) + iv.Substring(idp)

                                End If

                                While (fracs < divs)
                                    iv += "0"
                                    fracs += 1
                                End While

                            End If


                            If (m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "FLOAT" OrElse m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "DOUBLE") Then
                                sval = ByteAsciiEncoding.FloatDoubleToBytes(iv, m_Dimension)
                            Else

                                Dim nv As Long = 0
                                ' Only an exact uppercase "X" parses hex here. Unparsable text in
                                ' either style becomes 0 instead of throwing.
                                If m_Format = "X" Then

                                    If Not Long.TryParse(iv, Globalization.NumberStyles.HexNumber, Nothing, nv) Then
                                        nv = 0
                                    End If

                                ElseIf Not Long.TryParse(iv, nv) Then
                                    nv = 0
                                End If

                                sval = ByteAsciiEncoding.NumberToBytes(nv, m_Dimension, m_Addval)

                            End If



                    End Select
                End If
            Else
                sval = "0"
            End If

            Return sval

        End Get
    End Property
    ''' <summary>
    ''' Returns or sets the actual value of the element
    ''' </summary>
    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)

            ' Validation runs only when the value actually changes. The setter neither sets
            ' Modified nor touches the setup string; ValueString must be called to encode the new
            ' value.
            If (m_Value <> Value) Then
                Select Case m_Type.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                    Case "CHAR"
                        ' Char length is checked against Dimension. Logo text is hex, so two
                        ' characters count as one byte.
                        If (Value.Length > m_Dimension) Then
                            Throw New ApplicationException("Value too long!")
                        End If
                    Case "LOGO", "GLOGO"
                        If (Value.Length \ 2 > m_Dimension) Then
                            Throw New ApplicationException("Value too long!")
                        End If
                    Case Else
                        ' The text is compared numerically with Min and Max through implicit
                        ' conversion. The Integer sentinel values set in LoadNode disable each
                        ' bound, and non-numeric text throws from the conversion.
                        If (m_Min <> Integer.MinValue AndAlso Value < m_Min) Then
                            Throw New ApplicationException("Value too small!")
                        End If
                        If (m_Max <> Integer.MaxValue AndAlso Value > m_Max) Then
                            Throw New ApplicationException("Value too big!")
                        End If
                End Select
                m_Value = Value
            End If
        End Set
    End Property


    Public Property DefaultValue() As String
        Get
            Return m_DefaultValue
        End Get
        Set(ByVal Value As String)
            m_DefaultValue = Value
        End Set
    End Property
    ''' <summary>
    ''' Switches every element into default-writing mode in GetValue. Being shared, it affects all
    ''' elements until it is reset.
    ''' </summary>
    Public Shared Property SetDefault() As Boolean
        Get
            Return m_SetDefault
        End Get
        Set(ByVal Value As Boolean)
            m_SetDefault = Value
        End Set
    End Property
    Public Property IsTLogo() As Boolean
        Get
            Return m_IsTLogo
        End Get
        Set(ByVal Value As Boolean)
            m_IsTLogo = Value
        End Set
    End Property
    Public Property IsGLogo() As Boolean
        Get
            Return m_IsGLogo
        End Get
        Set(ByVal Value As Boolean)
            m_IsGLogo = Value
        End Set
    End Property
    Public Property NotFound As Boolean
        Get
            Return m_NotFound
        End Get
        Set(ByVal value As Boolean)
            m_NotFound = value
        End Set
    End Property
    Public Property NotFoundValue As Boolean
        Get
            Return m_NotFoundValue
        End Get
        Set(ByVal value As Boolean)
            m_NotFoundValue = value
        End Set
    End Property
    Public Property ChangedInterval As Boolean
        Get
            Return m_ChangedInterval
        End Get
        Set(ByVal value As Boolean)
            m_ChangedInterval = value
        End Set
    End Property
    Public Property IsSelected As Boolean
        Get
            Return m_Selected
        End Get
        Set(ByVal value As Boolean)
            m_Selected = value
        End Set
    End Property

    Public Property ElementXmlNode As Xml.XmlNode
        Get
            Return m_xmlNod
        End Get
        Set(value As Xml.XmlNode)
            m_xmlNod = value
        End Set
    End Property

    Public Property SmallerThanDefaultAllowed As Boolean
        Get
            Return m_SmallerThanDefaultAllowed
        End Get
        Set(ByVal value As Boolean)
            m_SmallerThanDefaultAllowed = value
        End Set
    End Property

    Public Property BiggerThanDefaultAllowed As Boolean
        Get
            Return m_BiggerThanDefaultAllowed
        End Get
        Set(ByVal value As Boolean)
            m_BiggerThanDefaultAllowed = value
        End Set
    End Property

    Public Property TextWidth As Integer
        Get
            Return m_TextWidth
        End Get
        Set(value As Integer)
            m_TextWidth = value
        End Set
    End Property

    Public Property MultiElementSeparator As String
        Get
            Return m_MultiElementSeparator
        End Get
        Set(value As String)
            m_MultiElementSeparator = value
        End Set
    End Property

    Public Property Loading As Boolean
        Get
            Return m_Loading
        End Get
        Set(value As Boolean)
            m_Loading = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the element from the same XML node at the same location, which re-reads its value
    ''' from the current setup string. Construction advances CurrentLocation, so the offset is saved
    ''' and restored to leave the layout of later elements unchanged. Category and layout fields are
    ''' then copied; the value itself comes from the re-read, not from this instance.
    ''' </summary>
    Public Function Clone(ByVal setup_scale As Scale) As SetupElement
        Dim currl As Integer = CurrentLocation
        Dim ce As New SetupElement(m_xmlNod, m_AreaSize, m_Index, setup_scale, m_Location, m_SetupAreaLocation, True, m_CategoryRepetitions)
        ' The location equals the one passed to the constructor, so this assignment does not
        ' trigger another read.
        ce.Location = m_Location
        ce.Category = m_Category.ToString()
        ce.CatPosition = m_CatPosition.ToString()
        ce.Description = m_Description.ToString()
        ce.ShortName = m_ShortName.ToString()
        ce.CatColoumns = m_CatColoumns
        ce.CatRows = m_CatRows
        ce.CatRow = m_CatRow
        ce.AreaLocation = m_SetupAreaLocation
        ce.AreaSize = m_AreaSize

        ce.SmallerThanDefaultAllowed = m_SmallerThanDefaultAllowed
        ce.BiggerThanDefaultAllowed = m_BiggerThanDefaultAllowed
        ce.TextWidth = m_TextWidth
        ce.MultiElementSeparator = m_MultiElementSeparator

        ce.CatWidth = m_CatWidth
        ce.CatAlign = m_CatAlign
        ce.Position = m_Position
        ce.Union = m_Union
        ce.Modified = m_Modified
        ce.Oiml = m_Oiml
        ce.Dimension = m_Dimension
        ce.Index = m_Index
        ce.DefaultValue = m_DefaultValue
        ce.IsTLogo = m_IsTLogo
        ce.IsGLogo = m_IsGLogo
        ce.XmlElementID = m_XmlElementID
        CurrentLocation = currl

        Return ce
    End Function

    ''' <summary>
    ''' True when the value differs from the snapshot taken by GetValue or ChangeReset.
    ''' </summary>
    Public ReadOnly Property Changed() As Boolean
        Get
            Return (m_ValueOriginal <> m_Value)
        End Get
    End Property

    ''' <summary>
    ''' Returns the position of the element
    ''' </summary>
    Public Property Position() As Integer
        Get
            Return m_Position
        End Get
        Set(ByVal Value As Integer)
            m_Position = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Info associated with the element
    ''' </summary>
    Public Property Info() As String
        Get
            Return m_Info
        End Get
        Set(ByVal Value As String)
            m_Info = Value
        End Set
    End Property
    Public Property InfoFont() As String
        Get
            Return m_InfoFont
        End Get
        Set(ByVal Value As String)
            m_InfoFont = Value
        End Set
    End Property

    Public Property Html() As String
        Get
            Return m_Html
        End Get
        Set(ByVal Value As String)
            m_Html = Value
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return m_Width
        End Get
        Set(ByVal Value As Integer)
            m_Width = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts the current value as the new baseline, so Changed returns False until the value is
    ''' edited again.
    ''' </summary>
    Public Sub ChangeReset()
        m_ValueOriginal = m_Value
    End Sub

    ''' <summary>
    ''' Shared for every element. Callers load the area's hex text here before constructing elements
    ''' or calling GetValue, and read it back after defaults or edits have been written.
    ''' </summary>
    Public Shared Property SetupString() As String
        Get
            Return m_SetupString
        End Get
        Set(ByVal Value As String)
            m_SetupString = Value
            If (Value = "") Then
            End If
        End Set
    End Property

    Public Property AreaLocation() As SetupElements.SETUP_AREA_LOCATION
        Get
            Return m_SetupAreaLocation
        End Get
        Set(ByVal Value As SetupElements.SETUP_AREA_LOCATION)
            m_SetupAreaLocation = Value
        End Set
    End Property

    Public Property AreaSize() As Integer
        Get
            Return m_AreaSize
        End Get
        Set(ByVal value As Integer)
            m_AreaSize = value
        End Set
    End Property

    Public Property SetupField As UFieldSetup
        Get
            Return m_SetupField
        End Get
        Set(ByVal value As UFieldSetup)
            m_SetupField = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the text of the LANGUAGE child whose "language" attribute matches the requested
    ''' language, or the dictionary language when none is given, comparing case-insensitively. An
    ''' "english" entry is the fallback, and the whole InnerText is returned when the first child
    ''' has no children of its own. An element without children has no FirstChild and throws; in
    ''' LoadNode, that exception is caught and logged.
    ''' </summary>
    Public Shared Function FilterLanguage(ByVal elem As Xml.XmlElement, Optional ByVal lang As String = "") As String
        Dim vret As String = elem.InnerText
        Dim xnod As Xml.XmlNode
        Dim found As Boolean = False
        Dim ennod As String = ""
        Dim ilang As String = IIf(lang <> "", lang.ToUpper(System.Globalization.CultureInfo.InvariantCulture), FMain.Dictionary.Language.ToUpper(System.Globalization.CultureInfo.InvariantCulture))
        If (elem.FirstChild.HasChildNodes) Then
            For Each xnod In elem.ChildNodes
                'Language language="english"
                If (xnod.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "LANGUAGE") Then
                    ' A LANGUAGE child without a "language" attribute makes this lookup throw.
                    If xnod.Attributes("language").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = ilang Then
                        vret = xnod.InnerText
                        found = True
                        Exit For
                    ElseIf xnod.Attributes("language").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                        ennod = xnod.InnerText
                    End If
                End If
            Next
            If (found = False AndAlso ennod <> "") Then

                vret = ennod

            End If
        End If
        Return vret
    End Function

    ''' <summary>
    ''' Works like FilterLanguage but returns InnerXml, so markup inside the chosen language entry
    ''' is kept for HTML display.
    ''' </summary>
    Public Shared Function FilterLanguageHtml(ByVal elem As Xml.XmlElement, Optional ByVal lang As String = "") As String
        Dim vret As String = elem.InnerXml
        Dim xnod As Xml.XmlNode
        Dim found As Boolean = False
        Dim ennod As String = ""
        Dim ilang As String = IIf(lang <> "", lang.ToUpper(System.Globalization.CultureInfo.InvariantCulture), FMain.Dictionary.Language.ToUpper(System.Globalization.CultureInfo.InvariantCulture))
        If (elem.FirstChild.HasChildNodes) Then
            For Each xnod In elem.ChildNodes
                'Language language="english"
                If (xnod.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "LANGUAGE") Then
                    If xnod.Attributes("language").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = ilang Then
                        vret = xnod.InnerXml
                        found = True
                        Exit For
                    ElseIf xnod.Attributes("language").Value.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                        ennod = xnod.InnerXml
                    End If
                End If
            Next
            If (found = False AndAlso ennod <> "") Then

                vret = ennod

            End If
        End If
        Return vret
    End Function

#End Region
End Class
