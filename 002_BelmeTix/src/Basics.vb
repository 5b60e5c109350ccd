' Loads, holds and creates the basic apps of one scale as Basic print vectors. The Scale
' constructor reads the matching VECTORS rows in name order and passes each to Add, which builds a
' Basic and saves it only when it has no ID. NewItem fills a new app with defaults, adds it the
' same way and then calls OnAfterAdd. ListItem, Node and Menu place the collection in the user
' interface, and the menu's one entry leads to NewItem.
Imports Dallaza
Imports Dallaza.Communication

Public Class Basics
    Inherits PrintVectors

    Private Const DTXT_BASICAPPS As String = "BASIC APPs"
    Private Const DTXT_BASIC_NEW As String = "New Basic app"

    Public Sub New()

    End Sub

    Public Sub New(Scale As Scale)
        m_Scale = Scale
        ' Only rows of this scale whose VEC_NUMBER is BASIC_VECTOR are read, the same number Add
        ' gives every item, so apps saved from here are found again on the next load.
        Dim reader As System.Data.OleDb.OleDbDataReader = DataManager.getSingletonDataManager().ExecuteQuery("SELECT * From VECTORS WHERE ID_SCL  = " & Scale.ID & " AND VEC_NUMBER = " + PrintVector.BASIC_VECTOR.ToString() + " Order by  VEC_NAME")

        While reader.Read()
            ' Each optional column starts from an empty or zero default and is overwritten only
            ' when the row holds a non-null value.
            Dim Printer As String = ""
            Dim VecNumbers As String = ""
            Dim VecTerm As String = ""
            Dim VecOptions As String = ""
            Dim VecRaw As Boolean = False
            Dim VecDataSize As Integer = 0
            Dim VecData As String = ""

            Dim VecName As String = reader("VEC_NAME").ToString()

            If Not IsDBNull(reader("PRINTER")) Then
                Printer = reader("PRINTER")
            End If
            If Not IsDBNull(reader("VEC_NUMBERS")) Then
                VecNumbers = reader("VEC_NUMBERS")
            End If
            If Not IsDBNull(reader("VEC_TERM")) Then
                VecTerm = reader("VEC_TERM")
                VecTerm = PrintVector.CheckTerminatorString(VecTerm)
            Else
                ' With no terminator in the row, the vector is loaded in full by its ID and its
                ' Term is used instead.
                Dim v As New PrintVector()
                v.ID = CInt(reader("ID"))
                v.Load(Nothing, False)
                VecTerm = v.Term
            End If
            If Not IsDBNull(reader("VEC_OPTIONS")) Then
                VecOptions = reader("VEC_OPTIONS")
            End If
            If Not IsDBNull(reader("VEC_RAW")) Then
                VecRaw = reader("VEC_RAW")
            End If
            If Not IsDBNull(reader("VEC_DATASIZE")) Then
                VecDataSize = CInt(reader("VEC_DATASIZE"))
            End If
            ' Data needs a full load, and gets one only for raw vectors or ones with a positive
            ' data size; otherwise it stays empty.
            If VecRaw OrElse VecDataSize > 0 Then
                Dim v As New PrintVector()
                v.ID = CInt(reader("ID"))
                v.Load(Nothing, False)
                VecData = v.Data
            End If

            ' DBNull.ToString returns an empty string, so null VEC_NOTES becomes empty notes,
            ' while a null VEC_NUMBER or ID makes CInt throw.
            Me.Add(CText.FromUnicode(reader("VEC_NAME").ToString()), _
                CText.FromUnicode(reader("VEC_NOTES").ToString()), _
                CInt(reader("VEC_NUMBER")), _
                Scale, Printer, CInt(reader("ID")), VecNumbers, VecTerm, VecOptions, VecRaw, VecDataSize, VecData)
        End While


        reader.Close()
    End Sub

    Public Overloads Sub Add(ByVal Name As String, ByVal Notes As String, ByVal Number As Integer, ByVal Scale As Scale, prn As String, Optional ByVal ID As Integer = 0, Optional intervals As String = "", Optional ByVal term As String = "", Optional ByVal options As String = "", Optional ByVal raw As Boolean = False, Optional ByVal datasize As Integer = 0, Optional ByVal data As String = "")
        Dim nwd As PrintVector = New Basic

        nwd.Name = Name
        nwd.Scale = Scale
        nwd.Notes = Notes
        nwd.Number = PrintVector.BASIC_VECTOR
        nwd.ID = ID
        nwd.Printer = prn

        nwd.Term = term
        nwd.Options = options
        nwd.Raw = raw
        nwd.DataSize = datasize
        nwd.Data = data
        nwd.Intervals = ""

        ' Only items with ID 0 are saved before joining the list; rows from the constructor carry
        ' their ID and are not saved here.
        If ID = 0 Then
            nwd.Save(Nothing, True, True)
        End If
        MyBase.InnerList.Add(nwd)
        nwd = Nothing
    End Sub
    Public Overloads Sub Add(ByVal Value As Basic)
        If Value.ID = 0 Then
            Value.Save(Nothing, True, True)
        End If
        MyBase.InnerList.Add(Value)
    End Sub

    Default Public Overloads Property Item(ByVal Index As Integer) As Basic
        Get
            ' DirectCast throws InvalidCastException if the slot holds anything other than a
            ' Basic.
            Return DirectCast(InnerList(Index), Basic)
        End Get
        Set(ByVal value As Basic)
            InnerList(Index) = value
        End Set
    End Property
    ''' <summary>
    ''' Linear search that returns the first item with the given ID, or Nothing when none matches.
    ''' </summary>
    Public Function SeekItem(ByVal IDToSeek As Integer) As Basic
        For Each a As Basic In InnerList
            If a.ID = IDToSeek Then
                Return a
            End If
        Next
        Return Nothing
    End Function


    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            ' Tag holds the collection itself so the list item leads back to it; the text is
            ' looked up under TXT_BASICAPPS with DTXT_BASICAPPS as the default.
            Return New System.Windows.Forms.ListViewItem With {.Text = FMain.Dictionary.GetText("TXT_BASICAPPS", DTXT_BASICAPPS), .ImageIndex = 16, .Tag = Me}
        End Get
    End Property

    Public Overrides ReadOnly Property Node() As TreeNode
        Get
            Return New TreeNode(FMain.Dictionary.GetText("TXT_BASICAPPS", DTXT_BASICAPPS)) With {.Tag = Me, .ImageIndex = 16, .SelectedImageIndex = 16}
        End Get
    End Property
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As ContextMenu
        Get
            Dim m As New ContextMenu
            m.MenuItems.Add(FMain.Dictionary.GetText("TXT_BASIC_NEW", DTXT_BASIC_NEW), New EventHandler(AddressOf m_MenuNew_Click))
            Return m
        End Get
    End Property

    Private Sub m_MenuNew_Click(sender As Object, e As EventArgs)
        NewItem()
    End Sub

    Public Overrides Function NewItem() As IBase
        Dim n As New Basic
        n.Scale = m_Scale
        ' The name counts existing items, so with two apps the new one is App #3.
        n.Name = "App #" & (Items.Count + 1).ToString
        n.Number = PrintVector.BASIC_VECTOR
        n.Term = "LF"

        ' A Printer built from the scale language has Columns, which selects the generic ASCII
        ' printer name; otherwise its own name is used. No language also gives the generic name.
        If m_Scale.Language <> "" Then
            Dim p As New Printer(m_Scale.Language)
            If p.Columns IsNot Nothing Then
                n.Printer = "GENERIC " + Printer.STANDARD_ASCII.ToUpper(Globalization.CultureInfo.InvariantCulture)
            Else
                n.Printer = p.Name
            End If
        Else
            n.Printer = "GENERIC " + Printer.STANDARD_ASCII.ToUpper(Globalization.CultureInfo.InvariantCulture)
        End If


        n.Raw = True
        n.Data = ""
        n.PrinterObj = New Printer(n.Printer)
        ' Add saves the app because its ID is still 0, and OnAfterAdd runs only after that.
        Add(n)
        MyBase.OnAfterAdd(n)

        Return n
    End Function
End Class
