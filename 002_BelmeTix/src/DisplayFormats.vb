' Loads a scale's display formats from the VECTORS table, saves new ones to the database as they
' enter the collection, and presents the collection as a list row, tree node and context menu.
' Formats are chosen by the numbers the scale lists in DisplayFormat, and a format whose ID is 0
' is saved before it is stored. AddReceived turns received formats into DisplayFormats with unique
' names, saves them with their print rows and reports percent progress through the caller's
' handler.
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports Ionic.Zip

Public Class DisplayFormats
    Inherits PrintVectors
    Public Event OnProgress(ByVal Msg As String)

    ''' <summary>
    ''' Fallback texts passed to FMain.Dictionary.GetText along with each lookup key.
    ''' </summary>
    Private Const DTXT_DISPLAYFORMATS As String = "DISPLAY FORMATs"
    Private Const DTXT_DISPLAYFORMAT_NEW As String = "New Display format"
    Private Const DTXT_DISPLAYFORMAT_RXALL As String = "Receive all display formats"
    Private Const DTXT_DISPLAYFORMAT_TXALL As String = "Transmit all display formats"

    Sub New()
    End Sub

    Sub New(ByVal Scale As Scale)
        m_Scale = Scale
        Dim strWhere As String = ""

        ' With no numbers listed, no query runs and the collection stays empty.
        If m_Scale.DisplayFormat IsNot Nothing AndAlso m_Scale.DisplayFormat().Count > 0 Then

            ' OR-ing every listed number: numbers 3 and 7 give "VEC_NUMBER = 3 OR VEC_NUMBER = 7".
            For Each i As Integer In m_Scale.DisplayFormat()
                If strWhere = "" Then
                    strWhere = "VEC_NUMBER = " & i.ToString
                Else
                    strWhere &= " OR VEC_NUMBER = " & i.ToString
                End If
            Next

            ' The parentheses around the OR group keep the ID_SCL test applying to every
            ' alternative; rows come back sorted by name.
            Dim rec As OleDbDataReader = _
                DataManager.getSingletonDataManager.ExecuteQuery("SELECT * From VECTORS " & _
                    "WHERE ID_SCL  = " & Scale.ID & " AND (" & strWhere & ") Order by  VEC_NAME")
            Do While rec.Read
                Dim s_printer As String = ""
                Dim s_numbers As String = ""
                Dim s_term As String = ""
                Dim s_options As String = ""
                Dim s_raw As Boolean = False
                Dim s_datasize As Integer = 0
                Dim s_data As String = ""

                Dim vec_name As String = rec.Item("VEC_NAME").ToString
                ' Columns may be DBNull; each then keeps the default set above.
                If Not IsDBNull(rec.Item("PRINTER")) Then s_printer = rec.Item("PRINTER")
                If Not IsDBNull(rec.Item("VEC_NUMBERS")) Then s_numbers = rec.Item("VEC_NUMBERS")
                ' The terminator is always the display constant, never read from the row.
                s_term = PrintVector.DISPLAY_VECTOR_TERMINATOR
                If Not IsDBNull(rec.Item("VEC_OPTIONS")) Then s_options = rec.Item("VEC_OPTIONS")
                If Not IsDBNull(rec.Item("VEC_RAW")) Then s_raw = rec.Item("VEC_RAW")
                If Not IsDBNull(rec.Item("VEC_DATASIZE")) Then s_datasize = rec.Item("VEC_DATASIZE")

                ' For raw or sized vectors the payload comes from a PrintVector loaded by the
                ' row's ID; other rows pass an empty Data.
                If s_raw OrElse s_datasize > 0 Then
                    Dim pv As New PrintVector
                    pv.ID = rec.Item("ID")
                    pv.Load(Nothing, False)
                    s_data = pv.Data
                End If

                ' Because the row's ID is passed, Add saves only when that ID is 0.
                Add(CText.FromUnicode(rec.Item("VEC_NAME").ToString), CText.FromUnicode(rec.Item("VEC_NOTES").ToString), _
                    rec.Item("VEC_NUMBER"), Scale, s_printer, rec.Item("ID"), _
                    s_numbers, s_term, s_options, s_raw, s_datasize, s_data)
            Loop
            rec.Close()
        End If
    End Sub

    'Adds DISPLAY FORMAT and Saves new ones to the Database
    Overloads Sub Add(ByVal Name As String, ByVal Notes As String, _
                    ByVal Number As Integer, _
                    ByVal Scale As Scale, _
                    ByVal prn As String, _
                    Optional ByVal ID As Integer = 0, _
                    Optional ByVal intervals As String = "", _
                    Optional ByVal term As String = "", _
                    Optional ByVal options As String = "", _
                    Optional ByVal raw As Boolean = False, _
                    Optional ByVal datasize As Integer = 0, _
                    Optional ByVal data As String = "")
        Dim tmp As PrintVector = New DisplayFormat
        tmp.Name = Name
        tmp.Scale = Scale
        tmp.Notes = Notes
        tmp.Number = Number
        tmp.ID = ID
        tmp.Printer = prn
        tmp.Term = term
        tmp.Options = options
        tmp.Raw = raw
        tmp.DataSize = datasize
        tmp.Data = data
        tmp.Intervals = ""
        ' ID 0 marks a format not yet in the database; others are only added to the list.
        If ID = 0 Then
            tmp.Save(Nothing, True, True)
        End If
        Me.InnerList.Add(tmp)
        tmp = Nothing
    End Sub

    Public Overloads Sub Add(ByVal Value As DisplayFormat)
        If Value.ID = 0 Then
            Value.Save(Nothing, True, True)
        End If
        Me.InnerList.Add(Value)
    End Sub

    ''' <summary>
    ''' Index is a list position; SeekItem looks up by database ID.
    ''' </summary>
    Default Public Property Item(ByVal Index As Integer) As DisplayFormat
        Get
            Return Me.InnerList(Index)
        End Get
        Set(ByVal Value As DisplayFormat)
            Me.InnerList(Index) = Value
        End Set
    End Property

    ''' <summary>
    ''' First format with a matching ID, or Nothing.
    ''' </summary>
    Public Function SeekItem(ByVal IDToSeek As Integer) As DisplayFormat
        For Each tmp As DisplayFormat In Me.InnerList
            If tmp.ID = IDToSeek Then Return tmp
        Next tmp
        Return Nothing
    End Function

    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim mnR As New ListViewItem
            mnR.Text = FMain.Dictionary.GetText("TXT_DISPLAYFORMATS", DTXT_DISPLAYFORMATS)
            mnR.ImageIndex = 17
            mnR.Tag = Me
            Return mnR
        End Get
    End Property

    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim mnR As New TreeNode(FMain.Dictionary.GetText("TXT_DISPLAYFORMATS", DTXT_DISPLAYFORMATS))
            mnR.Tag = Me
            mnR.ImageIndex = 17
            mnR.SelectedImageIndex = 17
            Return mnR
        End Get
    End Property

    ''' <summary>
    ''' True when two formats share a Number: each number is checked against those already seen, so
    ''' numbers 3, 5, 3 stop at the second 3. Fewer than two formats always give False.
    ''' </summary>
    Public Function OverlappedFormats() As Boolean
        Dim retval As Boolean = False
        Dim fmtnumbers As New List(Of Integer)
        If Me.InnerList.Count > 1 Then
            'Check numbers
            For Each fmt As DisplayFormat In Me.InnerList
                If retval Then Exit For
                Dim num As Integer = fmt.Number
                For cnt As Integer = 0 To fmtnumbers.Count - 1
                    If fmtnumbers(cnt) = num Then
                        retval = True
                        Exit For
                    End If
                Next
                fmtnumbers.Add(num)
            Next
        End If
        Return retval
    End Function

    ''' <summary>
    ''' New is always offered; receive-all needs the scale to list display format numbers, and
    ''' transmit-all also needs at least one format and no two formats with the same Number.
    ''' </summary>
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As ContextMenu
        Get
            Dim mnu As New ContextMenu
            mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_DISPLAYFORMAT_NEW", DTXT_DISPLAYFORMAT_NEW), AddressOf Me.m_MenuNew_Click)
            If m_Scale IsNot Nothing AndAlso m_Scale.DisplayFormat IsNot Nothing AndAlso m_Scale.DisplayFormat.Count > 0 Then
                mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_DISPLAYFORMAT_RXALL", DTXT_DISPLAYFORMAT_RXALL), AddressOf Me.m_MenuReceiveAllDefined_Click)
                If Me.InnerList.Count > 0 AndAlso Not OverlappedFormats() Then
                    mnu.MenuItems.Add(FMain.Dictionary.GetText("TXT_DISPLAYFORMAT_TXALL", DTXT_DISPLAYFORMAT_TXALL), AddressOf Me.m_MenuTransmitAll_Click)
                End If
            End If
            Return mnu
        End Get
    End Property

    Private Sub m_MenuNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        NewItem()
    End Sub

    ''' <summary>
    ''' Passes the scale's format numbers with save_and_close False; ReceiveAllFormats does the same
    ''' with the caller's choice.
    ''' </summary>
    Private Sub m_MenuReceiveAllDefined_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim fmts As New List(Of Integer)
        For i As Integer = 0 To m_Scale.DisplayFormat.Count - 1
            fmts.Add(CInt(m_Scale.DisplayFormat()(i)))
        Next
        FReceiveAll(False, fmts)
    End Sub

    Private Sub m_MenuTransmitAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TransmitAll()
    End Sub


    Public Sub ReceiveAllFormats(Optional ByVal save_and_close As Boolean = False)
        Dim fmts As New List(Of Integer)
        For i As Integer = 0 To m_Scale.DisplayFormat.Count - 1
            fmts.Add(CInt(m_Scale.DisplayFormat()(i)))
        Next
        FReceiveAll(save_and_close, fmts)
    End Sub

    ''' <summary>
    ''' A new format is named "Display #" plus one more than the item count, takes the scale's first
    ''' listed number or DISPLAY_VECTOR, and uses the display terminator.
    ''' </summary>
    Public Overrides Function NewItem() As IBase
        Dim item As New DisplayFormat
        item.Scale = m_Scale
        item.Name = "Display #" & (Me.Items.Count + 1).ToString
        If m_Scale.DisplayFormat IsNot Nothing AndAlso m_Scale.DisplayFormat().Count > 0 Then
            item.Number = m_Scale.DisplayFormat()(0)
        Else
            item.Number = PrintVector.DISPLAY_VECTOR
        End If
        item.Term = PrintVector.DISPLAY_VECTOR_TERMINATOR

        Dim printers() As Printer.GenericPrinter
        printers = Printer.GetGenericPrinters
        Dim defaultprinter_found As Boolean = False
        ' The printer named after the scale's Language is used only if it appears among the
        ' generic printers; otherwise printers(0) is taken, so that list must not be empty here.
        If m_Scale.Language <> "" Then
            Dim defaultprinter As New Printer(m_Scale.Language)
            For Each pp As Printer.GenericPrinter In printers
                If defaultprinter.Name = pp.Name Then
                    defaultprinter_found = True
                    Exit For
                End If
            Next
        End If
        If defaultprinter_found Then
            Dim defaultprinter As New Printer(m_Scale.Language)
            item.Printer = defaultprinter.Name
        Else
            Dim defaultprinter As New Printer(printers(0).Name)
            item.Printer = defaultprinter.Name
        End If

        item.PrinterObj = New Printer(item.Printer)
        ' Add saves the item if its ID is 0, before OnAfterAdd runs.
        Me.Add(item)
        OnAfterAdd(item)
        Return item
    End Function


    ''' <summary>
    ''' Runs only when formats were received. The caller's handler is wrapped as this class's
    ''' OnProgress handler for the loop and the main form is disabled meanwhile; mReceivedFormats is
    ''' walked from 1 to Count.
    ''' </summary>
    Public Overrides Sub AddReceived(ByVal progress_evhandler As PrintVectors.OnProgressEventHandler)
        If mReceivedFormats IsNot Nothing AndAlso mReceivedFormats.Count > 0 Then
            Dim progress_handler As DisplayFormats.OnProgressEventHandler = AddressOf progress_evhandler.Invoke
            AddHandler Me.OnProgress, progress_handler
            nFMain.Enabled = False
            For cnt As Integer = 1 To mReceivedFormats.Count
                Dim newitem As New DisplayFormat(CType(mReceivedFormats(cnt), PrintVector))

                Dim already_there As Integer = 0
                Dim already_there_index As Integer = 0
                ' Splits an existing name into a base and an optional " #n" suffix, so "Main #2"
                ' gives base "Main" and suffix 2.
                Dim rr As New Regex("^(?<name>[^\#]+)(\s+\#(?<idx>\d+))?$")
                If Me.InnerList.Count > 0 Then
                    For Each pv As PrintVector In Me.InnerList
                        Dim m As Match = rr.Match(pv.Name)
                        If m.Success Then
                            Dim n As String = m.Groups("name").Value
                            Dim i As Integer = 0
                            If m.Groups("idx").Value <> "" Then
                                i = CInt(m.Groups("idx").Value)
                            End If
                            ' Base names compare case-insensitively; matches are counted and the
                            ' highest suffix kept.
                            If n.ToLower = newitem.Name.ToLower Then
                                already_there += 1
                                If i > already_there_index Then
                                    already_there_index = i
                                End If
                            End If
                        End If
                    Next
                End If
                ' A clash gets the next suffix: existing "Main" and "Main #2" turn a received
                ' "Main" into "Main #3", while "Main" alone gives "Main #2".
                If already_there > 0 Then
                    If already_there_index > 0 Then
                        newitem.Name &= " #" & (already_there_index + 1).ToString
                    Else
                        newitem.Name &= " #" & (already_there + 1).ToString
                    End If
                End If
                ' Print rows are stamped with newitem.ID read after this Save, so the save has to
                ' come first; with SAVE_AS_RAW set the rows are not saved separately.
                newitem.Save(Nothing, False, True)
                If Not PrintVector.SAVE_AS_RAW Then
                    For Each print_row As PrintRow In newitem.PrintRows
                        print_row.IdVector = newitem.ID
                        print_row.Save()
                    Next
                End If
                Me.Add(newitem)

                ' Integer percentage of items done: item 1 of 3 reports "33%", item 3 "100%".
                RaiseEvent OnProgress((cnt * 100 \ mReceivedFormats.Count).ToString & "%")
            Next
            ' The handler is detached and the form re-enabled before the bulk-add and refresh
            ' notifications.
            RemoveHandler Me.OnProgress, progress_handler
            nFMain.Enabled = True
            OnAfterMultiAdd(mReceivedFormats)
            OnRefresh()
        End If
    End Sub

End Class
