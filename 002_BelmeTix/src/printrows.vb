' Models the rows of a print vector. Each PrintRow holds one integer value at a position (Index)
' inside a vector; the row is kept in the ROWS database table and transferred to a device over a
' serial port. PrintRows gathers a vector's rows, loads them from the table in ROW_INDEX order and
' keeps the Index values contiguous from 0 after removals. A row's Value is a character code, a
' control code below 32 or a macro reference from 300 up. PrintValue and PrintDescription turn it
' into text using the Scale that defines the macros.
Imports Dallaza.Instruments

Public Class PrintRow
    Implements IPrintRow
    Dim m_Index As Integer
    Dim m_Value As Integer
    Dim m_IdVector As Integer
    Dim m_ID As Integer
    Dim m_VectorNumber As Integer
    Dim m_Printer As String
    Protected mException As PrintVectorException

    Property ID() As Integer
        Get
            ID = m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property

    Public Property Index() As Integer Implements IPrintRow.Index
        Get
            Index = m_Index
        End Get
        Set(ByVal Value As Integer)
            m_Index = Value
        End Set
    End Property

    Property Value() As Integer Implements IPrintRow.Value
        Get
            Value = m_Value
        End Get
        Set(ByVal Value As Integer)
            m_Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Text shown for the value. Values of 300 and above give macro text, or an empty string when
    ''' no scale is given. Control codes other than line feed and carriage return give "@[n]", e.g.
    ''' 7 gives "@[7]". Anything else gives the character itself, passed through the printer's
    ''' ViewString when recode is on and a printer name is set.
    ''' </summary>
    Default ReadOnly Property PrintValue(ByVal mScale As Scale, Optional ByVal recode As Boolean = True) As String
        Get
            PrintValue = ""
            Dim Cmacro As New Macro()
            If m_Value >= 300 Then
                If Not mScale Is Nothing Then
                    If PrintValue = "" Then _
                        PrintValue = Cmacro.MacroValToStr(m_Value, mScale)
                End If
            ElseIf m_Value < 32 AndAlso m_Value <> 10 AndAlso m_Value <> 13 Then
                PrintValue = "@[" & m_Value.ToString() & "]"
            ElseIf recode AndAlso m_Printer <> "" Then
                Dim pr As New Printer(m_Printer)
                PrintValue = pr.ViewString(CStr(ChrW(m_Value)))
            Else
                PrintValue = CStr(ChrW(m_Value))
            End If
        End Get
    End Property
    ''' <summary>
    ''' Name of the macro the value refers to, or an empty string. Values above 32768 carry a
    ''' parameter-block number in the high byte: 33024 \ 256 = 129, minus 128 gives 1, which is
    ''' added to ParameterPrintBlocksStart. The macros are reloaded from the scale and searched by
    ''' ID only when the number reaches PrintBlocksStart.
    ''' </summary>
    ReadOnly Property PrintDescription(ByVal mScale As Scale) As String
        Get
            Dim macro_val As Integer
            PrintDescription = ""
            If m_Value > 32768 Then
                macro_val = m_Value \ 256 - 128 + mScale.ParameterPrintBlocksStart()
            Else
                macro_val = m_Value
            End If
            If Not mScale Is Nothing AndAlso macro_val >= mScale.PrintBlocksStart() Then
                mScale.LoadMacros()
                For Each macro As Macro In mScale.Macros
                    If macro.ID = macro_val Then
                        PrintDescription = macro.Name
                        Exit For
                    End If
                Next macro
            End If
        End Get
    End Property

    Property IdVector() As Integer
        Get
            IdVector = m_IdVector
        End Get
        Set(ByVal Value As Integer)
            m_IdVector = Value
        End Set
    End Property

    Property VectorNumber() As Integer Implements IPrintRow.VectorNumber
        Get
            VectorNumber = m_VectorNumber
        End Get
        Set(ByVal Value As Integer)
            m_VectorNumber = Value
        End Set
    End Property

    Property PrinterName() As String
        Get
            PrinterName = m_Printer
        End Get
        Set(ByVal Value As String)
            m_Printer = Value
        End Set
    End Property

    Public Sub New(ByVal IdVector As Integer, ByVal Index As Integer, ByVal VectorNumber As Integer)
        m_IdVector = IdVector : m_VectorNumber = VectorNumber : m_Index = Index
    End Sub

    Public Sub New(ByVal IdVector As Integer, ByVal Index As Integer, ByVal VectorNumber As Integer, ByVal Value As Integer, ByVal prn As String)
        m_IdVector = IdVector : m_VectorNumber = VectorNumber : m_Index = Index : m_Value = Value : m_Printer = prn
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Inserts the row when ID is 0 and then takes the largest ID in ROWS as its new ID; otherwise
    ''' it updates the row with that ID. A failed command throws with the database error text, so
    ''' the function returns only True.
    ''' </summary>
    Public Function Save() As Boolean
        Dim strSQL As String
        Dim mDm As DataManager = DataManager.getSingletonDataManager
        If (m_ID = 0) Then
            strSQL = "INSERT INTO [ROWS] (ID_VEC, ROW_VALUE,  ROW_INDEX) VALUES ( " & m_IdVector.ToString & "," & m_Value.ToString & "," & m_Index.ToString & " ) "
            If (mDm.ExecuteCommand(strSQL) = True) Then
                m_ID = CInt(mDm.ExecuteScalar("SELECT Max(ID) as MAXID From [ROWS]"))
            Else
                Throw New Exception("Cannot Save Data!" & Chr(13) & Chr(10) & "(" & DataManager.DBErrorMessage & ")" & Chr(13) & Chr(10))
            End If
        Else
            If (mDm.ExecuteCommand("UPDATE [ROWS] SET ID_VEC = " & m_IdVector.ToString & ", ROW_VALUE = " & m_Value.ToString & ", ROW_INDEX = " & m_Index.ToString & " WHERE ID = " & m_ID.ToString & " ") = False) Then
                Throw New Exception("Cannot Save Data!" & Chr(13) & Chr(10) & "(" & DataManager.DBErrorMessage & ")" & Chr(13) & Chr(10))
            End If
        End If
        Save = True
    End Function

    ''' <summary>
    ''' Reads the row's value from the device for the given vector in up to three attempts, each
    ''' waiting in 10 ms steps until the command is done. The value and the stored exception come
    ''' from the last attempt, and the result is True when its error number is 0.
    ''' </summary>
    Public Function Read(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal VectorNumber As Integer) As Boolean
        m_VectorNumber = VectorNumber
        Dim b As CommCommandReadBlock
        ' The command fills a separate row that carries only the position, so this row's value
        ' changes only after the loop.
        Dim blk As New PrintRow(m_IdVector, m_Index, m_VectorNumber)

        Dim tryagain As Integer = 3 'Try 3 times
        Do
            b = New CommCommandReadBlock(m_Serial)
            b.Block = blk
            b.Start(500)
            While b.Done = False
                System.Threading.Thread.Sleep(10)
            End While
            tryagain -= 1
        Loop While b.LastException.Number <> 0 AndAlso tryagain > 0
        m_Value = b.Block.Value
        mException = New PrintVectorException(b.LastException.Number, "READ ROW")
        Read = (b.LastException.Number = 0)
    End Function


    ''' <summary>
    ''' Sends the row to the device with the same three-attempt loop as Read, passing the start of
    ''' the parameter print blocks to the command.
    ''' </summary>
    Public Function Write(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal VectorNumber As Integer, ByVal PrintBlockParamsStart As Integer) As Boolean
        m_VectorNumber = VectorNumber
        Dim tryagain As Integer = 3 'Try 3 times
        ' A copy carrying the current value and printer name is sent.
        Dim writeBlock As New PrintRow(m_IdVector, m_Index, m_VectorNumber, m_Value, m_Printer)
        Dim CWb As CommCommandWriteBlock
        Do
            CWb = New CommCommandWriteBlock(m_Serial, PrintBlockParamsStart)
            CWb.Block = writeBlock
            CWb.Start(500)
            While CWb.Done = False
                System.Threading.Thread.Sleep(10)
            End While
            tryagain -= 1
        Loop While CWb.LastException.Number <> 0 AndAlso tryagain > 0
        mException = New PrintVectorException(CWb.LastException.Number, "WRITE ROW")
        Write = (CWb.LastException.Number = 0)
    End Function

    ReadOnly Property LastException() As PrintVectorException
        Get
            Return mException
        End Get
    End Property

End Class

Public Class PrintRows
    Inherits CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Loads a vector's rows sorted by ROW_INDEX and numbers them 0, 1, 2 in that order, whatever
    ''' ROW_INDEX holds. Passing the database ID means Add does not write them back.
    ''' </summary>
    Public Sub New(ByVal IdVector As Integer, ByVal prn As String)
        Dim mDm As DataManager = DataManager.getSingletonDataManager
        Dim rst As System.Data.OleDb.OleDbDataReader
        Dim i As Integer = 0
        rst = mDm.ExecuteQuery("SELECT * From [ROWS] WHERE ID_VEC=" & CStr(IdVector) & " Order by  ROW_INDEX")
        Do While (rst.Read)
            Add(i, CInt(rst.Item("ROW_VALUE")), CInt(rst.Item("ID_VEC")), prn, CInt(rst.Item("ID")), True)
            i += 1
        Loop
        rst.Close()
    End Sub

    ''' <summary>
    ''' Parses "value" or "value;parameter" made of digits only and returns the value, e.g. "300;2"
    ''' gives 300. Text that does not match, or a number in either part too large for Integer, gives
    ''' -1. The parameter is checked but not returned.
    ''' </summary>
    Private Function MacroVal(ByVal macro As String) As Integer
        MacroVal = -1
        Dim re As New System.Text.RegularExpressions.Regex("^(?<mval>\d+)(;(?<mpar>\d+))?$")
        Dim m As System.Text.RegularExpressions.Match = re.Match(macro)
        If m.Success Then
            Dim s_val As String = m.Groups("mval").Value
            Dim s_par As String = m.Groups("mpar").Value
            If Not Integer.TryParse(s_val, MacroVal) Then

                MacroVal = -1 ' ERROR
            Else
                Dim par As Integer
                If s_par <> "" AndAlso Not Integer.TryParse(s_par, par) Then MacroVal = -1 ' ERROR

            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a row and appends it. The row is written to the database only when SAVE_AS_RAW is
    ''' off, the row has no ID yet and save is True.
    ''' </summary>
    Public Sub Add(ByVal Index As Integer, ByVal Value As Integer, ByVal IDVector As Integer, ByVal prn As String, Optional ByVal ID As Integer = 0, Optional ByVal save As Boolean = True)
        Dim cs As New PrintRow
        cs.Index = Index
        cs.IdVector = IDVector
        cs.Value = Value
        cs.ID = ID
        cs.PrinterName = prn
        If Not PrintVector.SAVE_AS_RAW AndAlso ID = 0 Then
            If save Then
                cs.Save()
            End If
        End If
        MyBase.InnerList.Add(cs)
        cs = Nothing
    End Sub
    ''' <summary>
    ''' Appends a row without saving it and without a printer name, so its PrintValue does not
    ''' recode through a printer.
    ''' </summary>
    Public Sub AddNoSave(ByVal Index As Integer, ByVal Value As Integer, ByVal IDVector As Integer, Optional ByVal ID As Integer = 0)
        Dim cs As New PrintRow
        cs.Index = Index
        cs.IdVector = IDVector
        cs.Value = Value
        cs.ID = ID
        InnerList.Add(cs)
        cs = Nothing
    End Sub

    Default Property Item(ByVal Index As Integer) As PrintRow
        Get
            Return CType(MyBase.InnerList(Index), PrintRow)
        End Get
        Set(ByVal Value As PrintRow)
            MyBase.InnerList(Index) = Value
        End Set
    End Property

    Public Sub Add(ByVal Value As PrintRow)
        ' Invokes the List object Add() method.
        MyBase.InnerList.Add(Value)
    End Sub
    ''' <summary>
    ''' Finds the row by its Index, not by list position, deletes its database record by ID, removes
    ''' it from the list and renumbers the rest. Returns False when no row has that Index.
    ''' </summary>
    Public Function DeleteItem(ByVal IndexChild As Integer) As Boolean
        Dim row As PrintRow
        Dim m_Dm As DataManager = DataManager.getSingletonDataManager
        row = SeekItem(IndexChild)
        If row Is Nothing Then
            DeleteItem = False
        Else
            m_Dm.ExecuteCommand("DELETE * From [ROWS] WHERE ID = " & CStr(row.ID) & " ")
            MyBase.InnerList.Remove(row)
            Me.Resort()
            DeleteItem = True
        End If

    End Function
    ''' <summary>
    ''' Same as DeleteItem, but the database is not touched.
    ''' </summary>
    Public Function RemoveItem(ByVal IndexChild As Integer) As Boolean
        Dim row As PrintRow
        row = SeekItem(IndexChild)
        If row Is Nothing Then
            RemoveItem = False
        Else
            MyBase.InnerList.Remove(row)
            Me.Resort()
            RemoveItem = True
        End If
    End Function
    Private Sub Resort()
        '-----------------------------------------------------
        'Riordina i valori degli indici nelle righe appena
        'cancellata una riga per evitare buchi
        '-----------------------------------------------------
        Dim cy As Integer = 0
        ' Numbers follow list order: removing Index 1 from rows 0, 1, 2 leaves rows numbered 0 and
        ' 1.
        For Each row As PrintRow In Me
            row.Index = cy : cy += 1
        Next
    End Sub

    ''' <summary>
    ''' Returns the first row with the given Index, or Nothing when there is none.
    ''' </summary>
    Private Function SeekItem(ByVal IndexToSeek As Integer) As PrintRow
        'Seek
        Dim row As PrintRow
        SeekItem = Nothing
        For Each row In MyBase.InnerList
            If row.Index = IndexToSeek Then
                SeekItem = row : Exit Function
            End If
        Next

    End Function
End Class
