' Keeps a scale's print headers. Each Header holds four lines of font and text, plus an enabling
' mode and a line count. It is stored in the HEADERS table and can be sent to or read back from an
' instrument over a CommPort. Headers loads every row for one Scale, saves any header whose ID is
' still 0 when it is added, and deletes rows by ID. Both classes supply the tree node, list row
' and context menu shown by the main window. Text is kept with @[n] escapes: FilterText expands
' them before sending, and ReverseFilter rebuilds them after reading.
Imports System.Threading
Imports Dallaza.Communication
Imports Dallaza.Instruments
Public Class Header
	Inherits Base
	Implements ICloneable
	
	''' <summary>
	''' Default texts handed to FMain.Dictionary.GetText together with the matching TXT_ keys.
	''' </summary>
	Private Const DTXT_HEADER_EDIT As String = "Edit selected header"
	Private Const DTXT_HEADER_DISABLED As String = "Disabled"
	Private Const DTXT_HEADER_ALLTOTS As String = "All totalizations"
	Private Const DTXT_HEADER_TOTSANDTOTAL As String = "Totalizations and total"
	Private Const DTXT_HEADER_FIRSTTOT As String = "First totalization"
	
	
	''' <summary>
	''' Creates five SingleHeader entries. Every other member reads only indices 1 to 4, so the
	''' printed lines keep 1-based numbers that match the HED_FONTn/HED_TEXTn columns and the line
	''' numbers sent to the instrument.
	''' </summary>
	Sub New ()
		m_innerlist.Add(New SingleHeader)
		m_innerlist.Add(New SingleHeader)
		m_innerlist.Add(New SingleHeader)
		m_innerlist.Add(New SingleHeader)
		m_innerlist.Add(New SingleHeader)
	End Sub
	
	''' <summary>
	''' Saved in the PRINTER column; Write takes its printer name as a parameter and does not read
	''' this field.
	''' </summary>
	Private mPrinter As String = ""
	
	
	''' <summary>
	''' Zero means the header has no database row yet; Save inserts one and replaces this with the
	''' new row's ID.
	''' </summary>
	Private m_ID As Integer
	Private m_Name As String = ""
	Private m_Notes As String = ""
	''' <summary>
	''' Count of header lines sent to the instrument when enabled, and the number of lines
	''' StringValue joins, which keeps it within 0 to 4 there.
	''' </summary>
	Private m_Number As Integer = 1
	Private m_Enabled As HeaderEnabling = 0
	''' <summary>
	''' Filled once by the constructor and never replaced; Clone and CopyFrom write line values into
	''' these objects instead of sharing them.
	''' </summary>
	Private m_innerlist  As New ArrayList
	''' <summary>
	''' Save writes this scale's ID into ID_SCL and calls its UpdateCustomerDate, so it must be set
	''' before Save.
	''' </summary>
	Private m_Scale As Scale
	
	''' <summary>
	''' Save stores a member's numeric value (0 to 3 in declaration order), so reordering members
	''' changes what existing HED_ENABLED values mean.
	''' </summary>
	Public Enum HeaderEnabling
		Disable
		EnableFirstTotalization
		EnableAllTotalization
		EnableAllTotalizationAndTotal
	End Enum
	Public Property Notes As String 
		Get
			Return m_Notes
		End Get
		Set (Value As String)
			m_Notes = Value
		End Set
	End Property
	Public Property Name As String 
		Get
			Return m_Name
		End Get
		Set (Value As String)
			m_Name = Value
		End Set
	End Property
	Public Property ID As Integer 
		Get
			Return m_ID
		End Get
		Set (Value As Integer)
			m_ID = Value
		End Set
	End Property
	
	Public Property Number As Integer
		Get
			Return m_Number
		End Get
		Set
			m_Number = Value
		End Set
	End Property
	Public Property Enabled As HeaderEnabling
		Get
			Return m_Enabled
		End Get
		Set
			m_Enabled = Value
		End Set
	End Property
	
	Public Property Printer As String 
		Get
			Return mPrinter
		End Get
		Set (Value As String)
			mPrinter = Value
		End Set
	End Property
	
	''' <summary>
	''' Returns the stored SingleHeader itself, so callers change a line by setting Font or Text on
	''' the result; indices outside 0 to 4 make the ArrayList throw.
	''' </summary>
	Default Public ReadOnly Property Items(Index As Integer) As SingleHeader
		Get
			Return CType(m_innerlist(Index), SingleHeader)
		End Get
	End Property
	
	''' <summary>
	''' Persists in two steps. A header with ID 0 first gets a row holding only its name and scale,
	''' and takes the table's largest ID as its own. A single UPDATE then writes every field to that
	''' row. Each failure throws with the DataManager error text, so a return value is always True.
	''' </summary>
	Public Function Save() As Boolean
		Dim cmd As String
		Dim dm As DataManager = DataManager.getSingletonDataManager()
		
		If m_ID = 0 Then
			cmd = "INSERT INTO HEADERS (HED_NAME, ID_SCL) " & _
			" VALUES ('" & dm.FormatSQL(CText.ToUnicode(m_Name.ToString)) & "'," & m_Scale.ID.ToString() & ") "
			
			If dm.ExecuteCommand(cmd) Then
				m_ID = CInt(dm.ExecuteScalar("SELECT Max(ID) as MAXID From HEADERS"))
			Else
				Throw New Exception("Cannot Save Data!" & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
			End If
		End If
		' Text fields pass through CText.ToUnicode before FormatSQL, while fonts and the printer
		' name pass only through FormatSQL; the Headers constructor applies CText.FromUnicode to
		' the same text columns.
		cmd = "UPDATE HEADERS SET HED_NAME = '" & dm.FormatSQL(CText.ToUnicode(m_Name.ToString)) & _
		"', ID_SCL = " & m_Scale.ID.ToString() & _
		", HED_NUMBER = " & m_Number.ToString() & ", HED_NOTES = '" & dm.FormatSQL(CText.ToUnicode(m_Notes.ToString)) & _
		"', HED_ENABLED = " & CInt(m_Enabled).ToString() & _
		", HED_FONT1 = '" & dm.FormatSQL(Items(1).Font.ToString()) & _
		"', HED_TEXT1 = '" & dm.FormatSQL(CText.ToUnicode(Items(1).Text.ToString())) & _
		"', HED_FONT2 = '" & dm.FormatSQL(Items(2).Font.ToString()) & _
		"', HED_TEXT2 = '" & dm.FormatSQL(CText.ToUnicode(Items(2).Text.ToString())) & _
		"', HED_FONT3 = '" & dm.FormatSQL(Items(3).Font.ToString()) & _
		"', HED_TEXT3 = '" & dm.FormatSQL(CText.ToUnicode(Items(3).Text.ToString())) & _
		"', HED_FONT4 = '" & dm.FormatSQL(Items(4).Font.ToString()) & _
		"', HED_TEXT4 = '" & dm.FormatSQL(CText.ToUnicode(Items(4).Text.ToString())) & _
        "', PRINTER = '" & dm.FormatSQL(mPrinter.ToString()) & _
		"' WHERE ID = " & m_ID.ToString() & " "
		If dm.ExecuteCommand(cmd) Then
		Else
			Throw New Exception("Cannot Save Data!" & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
		End If

        ' Reached only after both statements succeeded, since each failure throws before this
        ' point.
        m_Scale.UpdateCustomerDate()

        Return True
    End Function

    Public Property Scale As Scale
        Get
            Return m_Scale
        End Get
        Set
            m_Scale = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens FHeader on this instance. On success, a different Header left in h afterwards is
    ''' copied into this one before OnRefresh, so callers keep holding the same object. Returns
    ''' False without refreshing when the form reports failure.
    ''' </summary>
    Public Overrides Function EditItem() As Boolean
        Dim h As Header = Me

        Dim frm As FHeader = New FHeader
        Dim frmResult As Boolean = frm.EDIT(h, False)

        If frmResult Then

            If Not Me Is h Then
                CopyFrom(h)
            End If
            OnRefresh()
            Return True
        End If

        Return False
    End Function
	''' <summary>
	''' Same flow as EditItem, but passes True as the second argument of FHeader.EDIT; the context
	''' menu built here does not call it.
	''' </summary>
	Public Function RxItem() As Boolean
		Dim h As Header = Me
		
		Dim frm as FHeader = New FHeader
        Dim frmResult as Boolean = frm.EDIT(h, True)
		
		If frmResult Then
			
			If Not Me Is h Then
				CopyFrom(h)
			End If
			OnRefresh()
			Return True
		End If
		
		Return False
	End Function

	''' <summary>
	''' Builds a new TreeNode on every read, labelled with the name and tagged with this header.
	''' </summary>
	Public Overrides ReadOnly Property Node As TreeNode
		Get
			Return New TreeNode(m_Name) With { _
				.Tag = Me, _
				.ImageIndex = 12, _
				.SelectedImageIndex = 12}
		End Get
	End Property

        Public Overrides ReadOnly Property ListItem(Optional objroot As Object = Nothing) As ListViewItem
            Get
                Dim lvi As New ListViewItem()
                With lvi
                    .Text = m_Name
                    .SubItems.Add(m_Notes)
                    .SubItems.Add(m_Number.ToString())
                    .SubItems.Add(Me.GetEnableString())
                    .SubItems.Add(Me.Items(1).Font)
                    .SubItems.Add(Me.Items(1).Text)
                    .SubItems.Add(Me.Items(2).Font)
                    .SubItems.Add(Me.Items(2).Text)
                    .SubItems.Add(Me.Items(3).Font)
                    .SubItems.Add(Me.Items(3).Text)
                    .SubItems.Add(Me.Items(4).Font)
                    .SubItems.Add(Me.Items(4).Text)
                    .ImageIndex = 12
                    .Tag = Me
                End With
                Return lvi
            End Get
        End Property

        ''' <summary>
        ''' Maps m_Enabled to its translated label; a value outside the four enum members gives an
        ''' empty string.
        ''' </summary>
        Private Function GetEnableString() As String
		Dim tmp As String = ""
		Select Case m_Enabled
			Case HeaderEnabling.Disable
				tmp = FMain.Dictionary.GetText("TXT_HEADER_DISABLED", DTXT_HEADER_DISABLED)
			Case HeaderEnabling.EnableAllTotalization
				tmp = FMain.Dictionary.GetText("TXT_HEADER_ALLTOTS", DTXT_HEADER_ALLTOTS)
			Case HeaderEnabling.EnableAllTotalizationAndTotal
				tmp = FMain.Dictionary.GetText("TXT_HEADER_TOTSANDTOTAL", DTXT_HEADER_TOTSANDTOTAL)
			Case HeaderEnabling.EnableFirstTotalization
				tmp = FMain.Dictionary.GetText("TXT_HEADER_FIRSTTOT", DTXT_HEADER_FIRSTTOT)
		End Select
		Return tmp
	End Function
	''' <summary>
	''' Shares m_Notes with Notes, so setting either changes both.
	''' </summary>
	Public Overrides Property RtfData As String
		Get
			Return m_Notes
		End Get
		Set (Value As String)
			m_Notes = Value
		End Set
	End Property
	
	Public Overrides ReadOnly Property Menu(Optional multi As Boolean = False) As ContextMenu
		Get
			Dim mnu As New System.Windows.Forms.ContextMenu()
			' Fresh single-entry menu on each read; its item runs EditItem.
			mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_HEADER_EDIT", DTXT_HEADER_EDIT), AddressOf m_MenuEdit_Click)
			Return mnu
		End Get
	End Property
	
	Private Sub  m_MenuEdit_Click(sender As System.Object, e As System.EventArgs)
		EditItem()
	End Sub
	Public Overrides ReadOnly Property CanAdd As Boolean
		Get
			Return False
		End Get
	End Property
	''' <summary>
	''' The database ID; Headers.SeekItem and DeleteItem match on this value.
	''' </summary>
	Public Overrides ReadOnly Property IDChild As Integer 
		Get
			Return m_ID
		End Get
    End Property


#Region "printing data"
    ''' <summary>
    ''' Scans left to right, copying text unchanged and expanding each @[n] into the character with
    ''' code n, but only when n parses as an integer below 256; any other escape is copied back
    ''' literally. A '@[' with no later ']' or directly followed by ']' is emitted as is, and
    ''' scanning continues after it. Example: 'AB@[13]C@[999]' becomes 'AB', character 13, then
    ''' 'C@[999]'.
    ''' </summary>
    Shared Function FilterText(txt As String) As String
        Dim t As String = ""
        Dim ttmp As String = txt
        While ttmp.Length > 0
            Dim p As Integer = ttmp.IndexOf("@[")
            If p >= 0 Then
                t &= ttmp.Substring(0, p)
                ttmp = ttmp.Substring(p + 2)
                p = ttmp.IndexOf("]")
                If p > 0 Then
                    Dim nu As String = ttmp.Substring(0, p)
                    ttmp = ttmp.Substring(p + 1)
                    Dim n As Integer
                    If Integer.TryParse(nu, n) AndAlso (n < 256) Then
                        t &= ChrW(n)
                    Else
                        t &= "@[" & nu & "]"
                    End If
                Else
                    t &= "@["
                End If
            Else
                t &= ttmp
                ttmp = ""
            End If
        End While
        Return t
    End Function

    ''' <summary>
    ''' Counterpart of FilterText for control characters: each character below 0x20 is written as
    ''' @[n] with its decimal code and other characters are copied, so a tab comes back as '@[9]'.
    ''' </summary>
    Shared Function ReverseFilter(txt As String) As String
        Dim rt As String = ""

        For i As Integer = 0 To txt.Length - 2
            Dim v As Integer = AscW(txt(i))
            If v < &H20 Then
                rt &= "@[" & v.ToString & "]"
            Else
                rt &= CStr(txt(i))
            End If
        Next
        Return rt
    End Function

    ''' <summary>
    ''' Sends the enabling command, then one command per line for all four lines. Each command is
    ''' started and polled every 10 ms until Done, which blocks the calling thread. The first
    ''' command with a non-zero LastException.Number ends the method with False, and commands
    ''' already sent stay applied. tprinter picks the Printer whose ToCharArray converts the
    ''' filtered text.
    ''' </summary>
    Function Write(CommPort As CommPort, tprinter As String) As Boolean
        Dim prn As New Printer(tprinter)

        Dim comh As New CommCommandHeadersSetEnabling(CommPort)
        ' A disabled header is still sent with a count of 1 instead of Number.
        If Enabled = HeaderEnabling.Disable Then
            comh.Count = 1
        Else
            comh.Count = Number
        End If
        comh.Enabling = Enabled
        comh.Start(500)
        While Not comh.Done
            Threading.Thread.Sleep(10)
        End While

        If comh.LastException.Number <> 0 Then
            Return False
        End If
        For num As Integer = 1 To 4
            Dim con As New CommCommandHeadersSetHeader(CommPort)
            con.Number = num
            ' The SingleHeader getter always returns a padded number such as '01', so
            ' Integer.Parse receives a numeric string here.
            con.Font = Integer.Parse(Items(num).Font)
            con.Text = prn.ToCharArray(FilterText(Items(num).Text))
            ' Each line goes out as exactly 24 characters; for example, a 10-character line gets
            ' 14 spaces appended.
            If con.Text.Length > 24 Then
                con.Text = con.Text.Substring(0, 24) 'tolgo eventuali caratteri in eccesso
            ElseIf con.Text.Length < 24 Then
                con.Text &= New String(" "c, 24 - con.Text.Length) 'riempio gli spazi mancanti
            End If
            con.Start(500)
            While Not con.Done
                Threading.Thread.Sleep(10)
            End While
            If con.LastException.Number <> 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Read doubles as a failure flag. If the enabling query fails, it is True, Number becomes 0,
    ''' Enabled becomes Disable, the lines are left as they were, and the method returns False.
    ''' Otherwise all four lines are requested in turn and the method returns True, even if a line's
    ''' query fails; such a line is blanked with font 0 and empty text.
    ''' </summary>
    Function Read(CommPort As CommPort) As Boolean
        

        Dim comh As New CommCommandHeadersGetEnabling(CommPort)
        comh.Start(1000)
        While Not comh.Done
            System.Threading.Thread.Sleep(10)
        End While
        If comh.LastException.Number = 0 Then
            Number = comh.Count
            Enabled = comh.Enabling

            Read = False
        Else
            Number = 0
            Enabled = HeaderEnabling.Disable
            Read = True
        End If

        If Not Read Then
            For num As Integer = 1 To 4
                Dim con As New CommCommandHeadersGetHeader(CommPort)
                con.Number = num
                con.Start(500)
                While Not con.Done
                    System.Threading.Thread.Sleep(10)
                End While
                If con.LastException.Number = 0 Then
                    ' The font goes through the SingleHeader setter, so values outside 0-2 become
                    ' 0. The text gets @[n] escapes back, so a later Write restores the same
                    ' characters through FilterText.
                    Items(num).Font = con.Font.ToString()
                    Items(num).Text = ReverseFilter(con.Text)
                Else
                    Items(num).Font = ""
                    Items(num).Text = ""
                End If
                If Read = True Then
                    Exit For
                End If
            Next
        End If
        Return Not Read


    End Function
#End Region
    ''' <summary>
    ''' Builds a Header with its own five SingleHeader objects and copies each field into them.
    ''' Scale is assigned, not cloned. ID is copied too, so saving the clone updates the original's
    ''' row.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim h As New Header
        h.Name = Me.Name
        h.Notes = Me.Notes
        h.Number = Me.Number
        h.Enabled = Me.Enabled
        h.Scale = Me.Scale
        h.ID = Me.ID
        h.Items(1).Font = Me.Items(1).Font
        h.Items(1).Text = Me.Items(1).Text
        h.Items(2).Font = Me.Items(2).Font
        h.Items(2).Text = Me.Items(2).Text
        h.Items(3).Font = Me.Items(3).Font
        h.Items(3).Text = Me.Items(3).Text
        h.Items(4).Font = Me.Items(4).Font
        h.Items(4).Text = Me.Items(4).Text
        h.Printer = Me.Printer

        Return h
    End Function

    ''' <summary>
    ''' Copies the same fields as Clone into this instance, writing line values into its own
    ''' SingleHeader objects; objects returned earlier by Items therefore keep reflecting this
    ''' header.
    ''' </summary>
    Public Sub CopyFrom(ByVal Original As Header)
        Name = Original.Name
        Notes = Original.Notes
        Number = Original.Number
        Enabled = Original.Enabled
        Scale = Original.Scale
        ID = Original.ID

        Me.Items(1).Font = Original.Items(1).Font
        Me.Items(1).Text = Original.Items(1).Text
        Me.Items(2).Font = Original.Items(2).Font
        Me.Items(2).Text = Original.Items(2).Text
        Me.Items(3).Font = Original.Items(3).Font
        Me.Items(3).Text = Original.Items(3).Text
        Me.Items(4).Font = Original.Items(4).Font
        Me.Items(4).Text = Original.Items(4).Text
        Me.Printer = Original.Printer

    End Sub

    Public Overrides ReadOnly Property VName As String
        Get
            Return Name
        End Get
    End Property

    Public Function StringValue() As String
        Dim txt As String = ""
        For i As Integer = 1 To m_Number
            Dim tmp As SingleHeader
            tmp = CType(m_innerlist(i), SingleHeader)
            txt = txt & tmp.Font & ";" & tmp.Text & ";"
        Next
        Return txt
    End Function

End Class

''' <summary>
''' One header line: a font number held as an integer but exposed as a two-digit string, and text
''' capped at 60 characters.
''' </summary>
Public Class SingleHeader
	
	Sub New()
	End Sub
	''' <summary>
	''' Goes through the property setters, so font clamping and text truncation apply here too.
	''' </summary>
	Sub New(Font As String, Text as String)
		Me.Font = Font
		Me.Text = Text
	End Sub
	''' <summary>
	''' Default font 1, which reads back as '01'.
	''' </summary>
	Private m_Font As Integer = 1
    Private m_Text As String = ""

    ''' <summary>
    ''' The setter stores 0 for anything non-numeric or outside 0-2: '5' and 'x' both read back as
    ''' '00', while '2' reads back as '02'.
    ''' </summary>
    Public Property Font As String
        Get
            Return m_Font.ToString.PadLeft(2, "0"c)
        End Get
        Set(value As String)
            If IsNumeric(value) Then
                If Val(value) < 0 OrElse Val(value) > 2 Then
                    m_Font = 0
                Else
                    m_Font = Integer.Parse(value)
                End If
            Else
                m_Font = 0
            End If
        End Set
    End Property

    ''' <summary>
    ''' Longer values keep only their first 60 characters; Write later sends at most 24 after escape
    ''' expansion and conversion.
    ''' </summary>
    Public Property Text As String
        Get
            Return m_Text
        End Get
        Set(value As String)
            m_Text = value
            If value.Length > 60 Then
                m_Text = value.Substring(0, 60)
            End If
        End Set
    End Property
End Class

''' <summary>
''' Holds the headers of one Scale, loaded from the database by the constructor.
''' </summary>
Public Class Headers
    Inherits BaseCollection

    Private m_Scale As Scale
    Private Const DTXT_HEADER_NEW As String = "New header"
    Private Const DTXT_HEADER_LABEL As String = "HEADERS"
    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_DB_NOTES As String = "Notes"
    Private Const DTXT_HEADER_NUMBER As String = "Number"
    Private Const DTXT_HEADER_ENABLE As String = "Enabling"
    Private Const DTXT_HEADER_FONT As String = "Font"
    Private Const DTXT_HEADER_TEXT As String = "Text"

    ''' <summary>
    ''' Index is the position in the list (name order for loaded rows), not the database ID; use
    ''' SeekItem for IDs.
    ''' </summary>
    Default Public Property Item(Index As Integer) As Header
        Get
            Return CType(InnerList.Item(Index), Header)
        End Get

        Set(value As Header)
            InnerList.Item(Index) = value
        End Set
    End Property

    ''' <summary>
    ''' Linear search by database ID; returns Nothing when no header matches.
    ''' </summary>
    Public Function SeekItem(IDToSeek As Integer) As Header
        Dim tmp As Header
        For Each tmp In InnerList
            If tmp.ID = IDToSeek Then
                Return tmp
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A header with ID 0 is saved first, so it has a row and an ID before joining the list.
    ''' Headers that already have an ID, such as those the constructor loads, are only appended. An
    ''' exception from Save propagates and leaves the list unchanged.
    ''' </summary>
    Sub Add(Value As Header)
        If Value.ID = 0 Then
            Value.Save()
        End If
        InnerList.Add(Value)
    End Sub

    ''' <summary>
    ''' Column order and count must match the sub-items Header.ListItem produces; each of the four
    ''' font/text pairs gets its line number appended to the label.
    ''' </summary>
    Public Overrides Sub CompileColumnHeader(LV As System.Windows.Forms.ListView)
        LV.Columns.Clear()
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES), 300, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_NUMBER", DTXT_HEADER_NUMBER), 50, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_ENABLE", DTXT_HEADER_ENABLE), 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_FONT", DTXT_HEADER_FONT) & "1", 50, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_TEXT", DTXT_HEADER_TEXT) & "1", 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_FONT", DTXT_HEADER_FONT) & "2", 50, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_TEXT", DTXT_HEADER_TEXT) & "2", 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_FONT", DTXT_HEADER_FONT) & "3", 50, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_TEXT", DTXT_HEADER_TEXT) & "3", 150, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_FONT", DTXT_HEADER_FONT) & "4", 50, HorizontalAlignment.Left)
        LV.Columns.Add(FMain.Dictionary.GetText("TXT_HEADER_TEXT", DTXT_HEADER_TEXT) & "4", 150, HorizontalAlignment.Left)
    End Sub
    Public Overrides ReadOnly Property ListItem(Optional objroot As Object = Nothing) As ListViewItem
        Get
            Return New ListViewItem With {
             .Text = FMain.Dictionary.GetText("TXT_HEADER_LABEL", DTXT_HEADER_LABEL),
             .ImageIndex = 12,
             .Tag = Me}
        End Get
    End Property
    Public Overrides ReadOnly Property Menu(Optional multi As Boolean = False) As System.Windows.Forms.ContextMenu
        Get
            Dim mnu As New System.Windows.Forms.ContextMenu()
            mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_HEADER_NEW", DTXT_HEADER_NEW), AddressOf m_MenuNew_Click)
            Return mnu
        End Get
    End Property

    Private Sub m_MenuNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        NewItem()

    End Sub
    ''' <summary>
    ''' Creates a header bound to this scale and opens its editor. Only a successful edit adds it,
    ''' which saves it because its ID is still 0, and raises OnAfterAdd. Returns Nothing otherwise.
    ''' </summary>
    Public Overrides Function NewItem() As IBase
        Dim h As New Header
        h.Scale = m_Scale
        If h.EditItem() Then
            Add(h)
            OnAfterAdd(h)
            Return h
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Loads every HEADERS row whose ID_SCL equals the scale's ID, ordered by name, and rebuilds
    ''' each Header field by field. Text columns pass through CText.FromUnicode, matching Save's
    ''' ToUnicode. The Finally block closes the reader even if a row fails to convert.
    ''' </summary>
    Sub New(Scale As Scale)
        Dim mydm As DataManager = DataManager.getSingletonDataManager()
        
        m_Scale = Scale
        Dim dr As System.Data.OleDb.OleDbDataReader = mydm.ExecuteQuery("SELECT * From HEADERS WHERE ID_SCL  = " & Scale.ID & " Order by HED_NAME")
        Try
            While dr.Read()
                Dim h As New Header
                h.ID = CInt(dr("ID").ToString)
                h.Name = CText.FromUnicode(dr("HED_NAME").ToString)
                h.Notes = CText.FromUnicode(dr("HED_NOTES").ToString)
                h.Number = CInt(dr("HED_NUMBER"))
                ' HED_ENABLED holds the integer Save wrote, cast back to the enum.
                h.Enabled = CType(CInt(dr("HED_ENABLED")), Header.HeaderEnabling)
                h.Items(1).Font = dr("HED_FONT1").ToString
                h.Items(1).Text = CText.FromUnicode(dr("HED_TEXT1").ToString)
                h.Items(2).Font = dr("HED_FONT2").ToString
                h.Items(2).Text = CText.FromUnicode(dr("HED_TEXT2").ToString)
                h.Items(3).Font = dr("HED_FONT3").ToString
                h.Items(3).Text = CText.FromUnicode(dr("HED_TEXT3").ToString)
                h.Items(4).Font = dr("HED_FONT4").ToString
                h.Items(4).Text = CText.FromUnicode(dr("HED_TEXT4").ToString)
                h.Scale = m_Scale
                Dim tprn As String = ""
                ' A NULL PRINTER column becomes an empty printer name.
                If Not IsDBNull(dr("PRINTER")) Then
                    tprn = CStr(dr("PRINTER"))
                End If
                h.Printer = tprn
                Add(h)
            End While
        Finally
            dr.Close()
        End Try

    End Sub
    Public Overrides ReadOnly Property IDChild As Integer
        Get
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' Deletes the database row first and touches the list only if that succeeds. Then the matching
    ''' header is removed (nothing happens if none has that ID), UpdateCustomerDate is called on the
    ''' scale, and OnAfterDelete is raised unless raise_delete is False. A failed delete returns
    ''' False with the list unchanged.
    ''' </summary>
    Public Overrides Function DeleteItem(IDChild As Integer, Optional raise_delete As Boolean = True) As Boolean
        If DataManager.getSingletonDataManager().ExecuteCommand("DELETE * From HEADERS WHERE ID = " & IDChild & " ") Then
            InnerList.Remove(SeekItem(IDChild))
            m_Scale.UpdateCustomerDate()
            If raise_delete Then
                OnAfterDelete()
            End If
            Return True
        End If
        Return False
    End Function
    Public ReadOnly Property Scale As Scale
        Get
            Return m_Scale
        End Get
    End Property

    Public Overrides ReadOnly Property CanDelete As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanSave As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsUpdatable As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property Node As TreeNode
        Get
            Return New TreeNode(FMain.Dictionary.GetText("TXT_HEADER_LABEL", DTXT_HEADER_LABEL)) With { _
                .Tag = Me, _
                .ImageIndex = 12, _
                .SelectedImageIndex = 12}
        End Get
    End Property
End Class
