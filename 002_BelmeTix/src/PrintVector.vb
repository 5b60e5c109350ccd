' Holds one print format for a scale: its name, notes, numbers, printer, terminator and options,
' plus its content as PrintRow values or as raw text in Data. It moves that content between the
' database, text files, an XML report and the scale's serial port. Convert parses text into rows
' using "@[n]" and "@[block;param]" escapes, and AddBlock turns row values back into that text.
' Load and LoadData fill the object from the VECTORS table, Save writes it back, and PrintRows
' lazily rebuilds the row list, falling back to parsing Data. Read/ReadEx and Write/WriteEx move
' rows over the port, switching baud rate and asking for a password on certain error numbers,
' while StopWorking sets a flag their loops poll.
Imports Dallaza.Instruments
Imports System.Data.OleDb
Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Text
Imports Dallaza.Language

''' <summary>
''' The UI side comes from the Base overrides near the end. ListItem and Node show the name, and
''' Menu offers printing. The RtfData property exposes the whole format as editable text, which is
''' parsed back and saved when assigned.
''' </summary>
Public Class PrintVector
    Inherits Base
    ''' <summary>
    ''' Line ending kinds reported by WhichTerminatorType. That method never returns MIXED, since a
    ''' mix of endings yields NONE, and GetTerminatorStringFromType also turns MIXED into the text
    ''' "NONE".
    ''' </summary>
    Public Enum TERMINATOR_TYPE
        NONE = 0
        CR = 1
        LF = 2
        CRLF = 3
        MIXED = 4
    End Enum
    Protected m_Name As String = ""
    Protected m_Notes As String = ""
    ''' <summary>
    ''' Format number used as the scale-side slot. It starts at 1, and writing a positive value
    ''' through Number also collapses Numbers to that single value and clears Intervals.
    ''' </summary>
    Protected m_Number As Integer = 1
    ''' <summary>
    ''' Comma-separated number list such as "1-3,5", stored in the VEC_NUMBERS column;
    ''' CheckNumFormats checks this syntax.
    ''' </summary>
    Protected m_Intervals As String
    Protected m_Numbers() As Integer
    Protected m_Scale As Scale
    Protected m_ID As Integer
    Protected mPrinter As String
    Protected mTerm As String
    ''' <summary>
    ''' When True the content lives as text in mData, which Preview, WriteEx and ReadEx handle
    ''' character by character. When False the PrintRow list is the primary content, and mData, if
    ''' kept, is derived from it.
    ''' </summary>
    Protected mRaw As Boolean = False
    ''' <summary>
    ''' Length of mData as written to VEC_DATA. LoadData reads exactly this many bytes back, so it
    ''' must match the stored blob. Save, SetRows and the RtfData setter store a byte count in the
    ''' printer encoding, while Read and ReadEx store a character count.
    ''' </summary>
    Protected mDataSize As Integer
    ''' <summary>
    ''' Format text in which control codes and print blocks appear as "@[n]" or "@[block;param]"
    ''' escapes, the syntax that Convert parses and AddBlock produces.
    ''' </summary>
    Protected mData As String
    Protected mOptions As String
    ''' <summary>
    ''' Row list, created empty in the constructor; an empty list is what makes the PrintRows getter
    ''' rebuild it.
    ''' </summary>
    Protected m_PrintRows As PrintRows
    ''' <summary>
    ''' Set by StopWorking and reset to False at the start of Read and Write; the transfer loops
    ''' poll it between rows, chunks or lines.
    ''' </summary>
    Protected mStop As Boolean = False
    ''' <summary>
    ''' Printer created from mPrinter on demand. Most methods test this field directly and fall back
    ''' to a temporary Printer or a default encoding instead of creating it.
    ''' </summary>
    Protected mPrinterObj As Printer = Nothing
    ''' <summary>
    ''' Passed by the RtfData setter to Save as its disable_main_form argument.
    ''' </summary>
    Protected mDisableMainOnSave As Boolean = True
    ''' <summary>
    ''' Per-row status text during Read and Write, such as "Row 5" and "Row 5 SENT".
    ''' </summary>
    Public Event Message(ByVal Msg As String)
    ''' <summary>
    ''' Progress as a whole percentage followed by "%"; for example, 37 of 100 characters parsed in
    ''' Convert gives "37%".
    ''' </summary>
    Public Event OnProgress(ByVal Msg As String)
    ''' <summary>
    ''' Raised with 1 for each row that Preview renders, so a listener can advance a bar by the row
    ''' count.
    ''' </summary>
    Public Event OnPreviewProgress(ByVal addval As Integer)
    Public Shared NEW_VECTOR_NAME As String = "New print format"
    Public Shared BASIC_VECTOR As Integer = 200
    Public Shared BASIC_RAM_VECTOR As Integer = 201
    Public Shared BASIC_DEFAULT_TERMINATOR As String = "LF"
    ''' <summary>
    ''' Read and Write compare VectorNumber against the literal 100, which equals this value.
    ''' </summary>
    Public Shared PC_VECTOR As Integer = 100
    Public Shared DISPLAY_VECTOR As Integer = 99
    Public Shared DISPLAY_VECTOR_TERMINATOR As String = "CR"
    ''' <summary>
    ''' When True, Save, Read, ReadEx and the RtfData setter also keep row-based formats as escaped
    ''' text in mData and store it in VEC_DATA. Preview prefers that text whenever DataSize is above
    ''' zero.
    ''' </summary>
    Public Shared SAVE_AS_RAW As Boolean = True
    ''' <summary>
    ''' Builds a new PrintVector field by field. Number is assigned before Numbers and Intervals
    ''' because the Number setter overwrites both when positive; the reverse order would lose the
    ''' source's lists. Numbers is an array, so the clone refers to the same Integer array as the
    ''' source.
    ''' </summary>
    Public Overridable Function Clone() As PrintVector
        Dim rPrint As New PrintVector()

        rPrint.Name = Name
        rPrint.Notes = Notes
        rPrint.Number = Number
        rPrint.Scale = Scale
        rPrint.ID = ID
        rPrint.Printer = Printer
        Dim rows As PrintRows
        ' Reading PrintRows on the copy runs its lazy getter with the ID and Printer just
        ' assigned. The Convert fallback cannot run here, because the copy's DataSize is still 0
        ' at this point.
        rows = rPrint.PrintRows
        rPrint.Numbers = Numbers
        rPrint.Intervals = Intervals
        rPrint.Term = mTerm
        rPrint.Options = mOptions
        rPrint.Raw = mRaw
        rPrint.DataSize = mDataSize
        rPrint.Data = mData
        Return rPrint
    End Function
    ''' <summary>
    ''' Overwrites this object with another format's settings and data. The row list is dropped and
    ''' rebuilt from the new ID and printer, which is why ID and Printer are assigned first. The
    ''' same Number-before-Numbers order as in Clone keeps the source's lists.
    ''' </summary>
    Public Sub CopyFrom(ByVal vec As PrintVector)
        Name = vec.Name
        Notes = vec.Notes
        Number = vec.Number
        Scale = vec.Scale
        ID = vec.ID
        Printer = vec.Printer
        m_PrintRows.Clear()
        ' Built after ID and Printer were set above, so it uses the copied values rather than this
        ' object's old ones.
        m_PrintRows = New PrintRows(m_ID, mPrinter)

        Numbers = vec.Numbers
        Intervals = vec.Intervals
        mTerm = vec.Term
        mOptions = vec.Options
        mRaw = vec.Raw
        mDataSize = vec.DataSize
        mData = vec.Data
    End Sub
    ''' <summary>
    ''' Error number and context of the last transfer step, exposed by LastException. The context
    ''' is, for example, "FORMAT", "GETMOT", "SETMOT" or "ID=" followed by a row index.
    ''' </summary>
    Protected mException As PrintVectorException
    'PENDING ZONE******************************************************************************************************
    Public ReadOnly Property PrintRows() As PrintRows
        Get
            ' Lazy load: an empty list is replaced by one built from the current ID and printer.
            ' If that is still empty while DataSize is positive, mData is parsed with recoding on
            ' and without the 512 index offset used for database rows.
            If m_PrintRows.Count = 0 Then

                m_PrintRows = New PrintRows(m_ID, mPrinter)
                If m_PrintRows.Count = 0 And mDataSize > 0 Then
                    m_PrintRows = Convert(mData, True, False)
                End If
            End If
            Return m_PrintRows
        End Get
    End Property
    ''' <summary>
    ''' Returns the current list as it is, without the rebuild the PrintRows property performs when
    ''' the list is empty.
    ''' </summary>
    Public Function GetPrintRows() As PrintRows
        Return m_PrintRows
    End Function

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property
    Public Property Scale() As Scale
        Get
            Return m_Scale
        End Get
        Set(ByVal Value As Scale)
            m_Scale = Value

        End Set
    End Property
    Public Property Number() As Integer
        Get
            Return m_Number
        End Get
        Set(ByVal Value As Integer)
            m_Number = Value
            ' Only positive values reset the lists; a Number of 0 or below keeps Numbers and
            ' Intervals, which FirstNumber then relies on.
            If m_Number > 0 Then
                ReDim m_Numbers(0)
                m_Numbers(0) = m_Number
                m_Intervals = ""
            End If
        End Set
    End Property
    Public Property Numbers() As Integer()
        Get
            Return m_Numbers
        End Get
        Set(ByVal Value As Integer())
            m_Numbers = Value
        End Set
    End Property
    Public ReadOnly Property FirstNumber() As Integer
        Get
            ' When Number is 0 or below, the first element of Numbers is used, so Numbers must
            ' then hold at least one element.
            If m_Number > 0 Then Return m_Number
            Return m_Numbers(0)
        End Get
    End Property

    Public Property Intervals() As String
        Get
            Return m_Intervals
        End Get
        Set(ByVal Value As String)
            m_Intervals = Value
        End Set
    End Property

    'END ZONE*********************************************************************************************************

    Public Property Notes() As String
        Get
            Return m_Notes
        End Get
        Set(ByVal Value As String)
            m_Notes = Value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value

        End Set
    End Property

    Public Property Printer() As String
        Get
            Return mPrinter
        End Get
        Set(ByVal Value As String)
            mPrinter = Value
        End Set
    End Property
    Public Property Term() As String
        Get
            Return mTerm
        End Get
        Set(ByVal Value As String)
            mTerm = Value
        End Set
    End Property

    Public Property Options() As String
        Get
            Return mOptions
        End Get
        Set(ByVal Value As String)
            mOptions = Value
        End Set
    End Property
    Public Property PrinterObj() As Printer
        Get
            ' Created on first read from the printer name; assigning Nothing makes the next read
            ' build a fresh one.
            If mPrinterObj Is Nothing Then
                mPrinterObj = New Printer(mPrinter)
            End If
            Return mPrinterObj
        End Get
        Set(ByVal Value As Printer)
            mPrinterObj = Value
        End Set
    End Property

    Public Property Raw() As Boolean
        Get
            Return mRaw
        End Get
        Set(ByVal Value As Boolean)
            mRaw = Value
        End Set
    End Property

    Public Property DataSize() As Integer
        Get
            Return mDataSize
        End Get
        Set(ByVal Value As Integer)
            mDataSize = Value
        End Set
    End Property
    Public Property Data() As String
        Get
            Return mData
        End Get
        Set(ByVal Value As String)
            mData = Value
        End Set
    End Property
    Public Property DisableMainOnSave() As Boolean
        Get
            Return mDisableMainOnSave
        End Get
        Set(ByVal Value As Boolean)
            mDisableMainOnSave = Value
        End Set
    End Property
    ''' <summary>
    ''' Parses format text left to right into a fresh PrintRows list, one row per output value.
    ''' "@[n]" with digits only yields value n, and "@[block;param]" yields a packed parameter
    ''' value. Any other character yields one row per character returned by the printer's recoding,
    ''' or the character itself when recode is False. With fordb True, only the escape rows get 512
    ''' added to their Index. Empty input returns an empty list and raises no progress.
    ''' </summary>
    Public Function Convert(ByVal StringValue As String, Optional ByVal recode As Boolean = True, Optional ByVal fordb As Boolean = True) As PrintRows

        Dim i As Integer
        Dim d1 As Integer
        Dim d2 As Integer
        Dim d3 As Integer
        Dim s As String
        Dim s1 As String
        ' The list itself gets ID 0; each row receives the vector ID on its own through IdVector.
        Dim rValue As New PrintRows(0, mPrinter)
        Dim BaseString As String = StringValue
        Dim Parameter As PrintRow
        While (i < BaseString.Length())

            RaiseEvent OnProgress(i * 100 \ BaseString.Length() & "%")

            Parameter = New PrintRow
            Parameter.IdVector = m_ID
            Dim pValue As Boolean = False

            Dim ss As String = BaseString.Substring(i)
            ' An escape is taken only when the text between "@[" and the first "]" is digits,
            ' optionally followed by ";" and more digits. Text such as "@[x]" or "@[]" is parsed
            ' character by character instead.
            If ss.StartsWith("@[") AndAlso ss.IndexOf("]") > 2 Then
                Dim t As String = ss.Substring(2, ss.IndexOf("]") - 2)
                Dim r As New Regex("^\d+(;\d+)?$")
                If r.Match(t).Success Then
                    pValue = True
                End If
            End If
            If pValue Then
                d1 = BaseString.IndexOf("@[", i)
                d2 = BaseString.IndexOf("]", i)
                d3 = -1
                If d2 >= 0 Then
                    d3 = BaseString.IndexOf("@[", i + 1)
                End If
                ' Accepts the escape when the closing bracket comes after the opening one and no
                ' other "@[" starts before it. i then jumps past the bracket, so the whole escape
                ' produces at most one row.
                If d2 > 0 AndAlso d2 > d1 AndAlso (d3 = -1 OrElse d3 > d2) Then
                    s1 = BaseString.Substring(d1 + 2, d2 - (d1 + 2))
                    i = d2 + 1
                    ' Plain number: for example, "@[13]" gives value 13 at the next index, or that
                    ' index plus 512 when fordb is True.
                    If (IsNumeric(s1)) Then
                        Parameter.Value = Integer.Parse(s1)
                        Parameter.Index = rValue.Count()
                        If fordb Then Parameter.Index += 512
                        rValue.Add(Parameter)
                    Else
                        If InStr(BaseString.Substring(d1 + 2, d2 - d1 - 1), ";", CompareMethod.Binary) > 0 Then
                            Dim _s As String = BaseString.Substring(d1 + 2, d2 - d1 - 2)
                            ' The block part is read as the first three characters and the
                            ' parameter from the fifth character on. With
                            ' ParameterPrintBlocksStart 400, "@[412;5]" gives ((412 - 400) + 128)
                            ' * 256 + 5 = 35845, the value AddBlock turns back into "@[412;5]".
                            Parameter.Value = ((CInt(_s.Substring(0, 3)) - m_Scale.ParameterPrintBlocksStart) + 128) * 256 + (CInt(_s.Substring(4)))
                            Parameter.Index = rValue.Count()
                            If fordb Then Parameter.Index += 512
                            rValue.Add(Parameter)
                        End If
                    End If
                    Continue While
                End If
                ' Fallback when the bracket check fails: the current character alone becomes a
                ' row, and the scan moves on by one.
                s = BaseString.Substring(i, 1)
                Parameter.Value = AscW(s)
                Parameter.Index = rValue.Count()
                rValue.Add(Parameter)
                i += 1
            Else
                s = BaseString.Substring(i, 1)
                Dim bytedata() As Char
                ' Recoding goes through the existing printer object or a temporary one built from
                ' the printer name. One input character may yield several values, and each is
                ' stored as its own row with consecutive indexes.
                If recode Then
                    Dim tempprinter As Printer
                    If mPrinterObj Is Nothing Then
                        tempprinter = New Printer(mPrinter)
                    Else
                        tempprinter = mPrinterObj
                    End If
                    bytedata = tempprinter.ToCharArray(s)
                Else
                    bytedata = s.ToCharArray()
                End If
                For k As Integer = 0 To bytedata.Length - 1
                    If k > 0 Then
                        Parameter = New PrintRow
                        Parameter.IdVector = m_ID
                    End If
                    Parameter.Value = AscW(bytedata(k))
                    ' Values above 256 are replaced by 63, the code of "?"; a value of exactly 256
                    ' is kept.
                    If Parameter.Value > 256 Then
                        Parameter.Value = 63
                    End If
                    Parameter.Index = rValue.Count()
                    rValue.Add(Parameter)
                Next
                i += 1
            End If
        End While
        Parameter = Nothing
        Return rValue
    End Function
    ''' <summary>
    ''' Appends a text file's content to the current rows. The text passes through the printer
    ''' encoding and back, is parsed with Convert, and each value is added with the next free index,
    ''' stopping after the first end value 300. If no 300 was found, a 300 row is appended. Returns
    ''' False only for an empty file. Rows are appended, not replaced, so callers clear the list
    ''' first.
    ''' </summary>
    Public Function Import(ByVal Path_File As [String], Optional ByVal save As Boolean = True, Optional ByVal recode As Boolean = True) As Boolean
        Dim oFileData As String = ""
        Dim oTRowList As PrintRows
        Dim Parameter As PrintRow
        Dim term_added As Boolean = False
        Dim sr As String = System.IO.File.ReadAllText(Path_File)
        If sr.Length = 0 Then
            Return False
        Else
            Dim tempprinter As Printer
            If mPrinterObj Is Nothing Then
                tempprinter = New Printer(mPrinter)
            Else
                tempprinter = mPrinterObj
            End If
            ' Round trip through the printer encoding: characters that encoding cannot represent
            ' are replaced by its fallback before parsing, so the rows only hold values the
            ' printer encoding can map.
            Dim ansicp As Encoding = tempprinter.Encoding
            Dim unicode As Encoding = System.Text.Encoding.Unicode
            Dim unicodeBytes() As Byte = unicode.GetBytes(sr)
            Dim ansiBytes() As Byte = Encoding.Convert(unicode, ansicp, unicodeBytes)
            oFileData = ansicp.GetString(ansiBytes)

            ' fordb keeps its default True here, but the 512 index offset does not matter, because
            ' only each row's Value is used below.
            oTRowList = Convert(oFileData, recode)

            For Each Parameter In oTRowList

                ' Values outside -32768..65535 are stored as 0.
                If Parameter.Value < -32768 OrElse Parameter.Value > 65535 Then
                    Parameter.Value = 0
                End If

                ' The save argument is passed through for each parsed row; the end row appended
                ' below always passes True.
                m_PrintRows.Add(m_PrintRows.Count(), Parameter.Value, m_ID, mPrinter, 0, save)

                ' Anything after the first 300 in the file is ignored.
                If Parameter.Value = 300 Then
                    term_added = True
                    Exit For
                End If
            Next Parameter
            oTRowList = Nothing
            If Not term_added Then
                Parameter = New PrintRow()
                Parameter.Value = 300
                Parameter.Index = m_PrintRows.Count()
                Parameter.IdVector = m_ID
                m_PrintRows.Add(m_PrintRows.Count(), Parameter.Value, m_ID, mPrinter, 0, True)
                Parameter = Nothing
            End If
            Return True
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the list in Index order by searching for index 0, 1, ... up to Count - 1. Only the
    ''' first row with a given index is kept, and rows whose index is not below Count are left out.
    ''' For indexes 0, 2 and 3 in a list of three, the result holds the rows for 0 and 2.
    ''' </summary>
    Public Sub Reorder_Rows()
        Dim i As Integer = 0
        Dim count As Integer = m_PrintRows.Count
        Dim TempRowObj As PrintRow = Nothing
        Dim newPTRow As New PrintRows(m_ID, mPrinter)
        newPTRow.Clear()
        For i = 0 To count - 1
            For Each TempRowObj In m_PrintRows
                If TempRowObj.Index = i Then
                    newPTRow.Add(TempRowObj)
                    Exit For
                End If
            Next
        Next
        m_PrintRows.Clear()
        m_PrintRows = newPTRow

    End Sub
    ''' <summary>
    ''' Writes each row's text form to a file, one byte per character; the text comes from the row's
    ''' default property with the scale and False. Returns False when there is no row list. A
    ''' character above 255 makes the Byte conversion throw, and the Finally block still closes the
    ''' writer and the file.
    ''' </summary>
    Public Function Export(ByVal Path_File As String) As Boolean
        ' Only the last three characters are checked, ignoring case, so "out.txt" is kept and
        ' "out" becomes "out.TXT".
        If UCase(Right(Path_File, 3)) <> "TXT" Then Path_File &= ".TXT"
        Dim ExFile As New FileInfo(Path_File)
        Try
            ' Any error while deleting an old file is ignored; the file is then opened with
            ' OpenOrCreate.
            If File.Exists(ExFile.FullName) Then
                ExFile.Delete()
            End If
        Catch ex As Exception
        End Try
        Dim fstream As New FileStream(Path_File, FileMode.OpenOrCreate)

        Dim wbw As New BinaryWriter(fstream)

        Try
            If Not m_PrintRows Is Nothing Then

                Dim rowData As String
                Dim j As Integer

                For Each tr As PrintRow In m_PrintRows
                    rowData = tr(m_Scale, False)

                    If (rowData.Length = 1) Then
                        wbw.Write(CType(AscW(Mid(rowData, 1, 1)), Byte))
                    Else
                        For j = 1 To rowData.Length
                            wbw.Write(CType(AscW(Mid(rowData, j, 1)), Byte))
                        Next
                    End If
                Next
                Export = True
            Else
                Export = False
            End If
        Finally
            wbw.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes a readable copy of the format to a .TXT file in UTF-16 through WriteFile. Raw
    ''' formats, and any format with stored data while SAVE_AS_RAW is on, write mData; otherwise
    ''' each row's preview text is concatenated. The RtfData getter reads this file back.
    ''' </summary>
    Public Function Preview(ByVal Path_File As String) As Boolean
        If UCase(Right(Path_File, 3)) <> "TXT" Then Path_File &= ".TXT"
        Dim ExFile As New FileInfo(Path_File)
        Try
            ExFile.Delete()
        Catch ex As Exception

        End Try
        ExFile = Nothing
        ' With SAVE_AS_RAW True, a non-raw format with DataSize above zero also takes this branch,
        ' so its preview comes from mData, not from the rows.
        If mRaw OrElse (SAVE_AS_RAW AndAlso mDataSize > 0) Then
            Dim ansicp As Encoding
            If Not mPrinterObj Is Nothing Then
                ansicp = mPrinterObj.Encoding
            Else
                ' Without a printer object, the fixed code page 1252 is used, whereas Save and
                ' LoadData fall back to Encoding.Default.
                ansicp = System.Text.Encoding.GetEncoding(1252)
            End If
            Dim unicode As Encoding = System.Text.Encoding.Unicode
            Dim unicodeBytes() As Byte = Nothing
            ' Encodes mData with the chosen code page and decodes it back, so characters outside
            ' that code page come out as its replacement character.
            unicodeBytes = ansicp.GetBytes(mData)
            Dim ansiBytes() As Byte = Encoding.Convert(ansicp, unicode, unicodeBytes)
            Dim ansiString As String = unicode.GetString(ansiBytes)
            WriteFile(Path_File, ansiString)
            Return True
        Else
            ' Calling the property triggers the lazy rebuild, and the loop then walks the same
            ' field the getter filled.
            If Not Me.PrintRows Is Nothing Then
                Dim tempstring As String = ""
                Dim tr As PrintRow
                For Each tr In m_PrintRows
                    tr.PrinterName = mPrinter
                    ' Each row is given the printer name before rendering, and its default
                    ' property with the scale and True supplies the preview text.
                    tempstring &= tr(m_Scale, True)
                    RaiseEvent OnPreviewProgress(1)
                Next
                WriteFile(Path_File, tempstring)
                tr = Nothing
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Stores the format in the VECTORS table: INSERT when ID is 0 (the new ID is read back),
    ''' UPDATE otherwise, then the VEC_DATA blob when raw or SAVE_AS_RAW. A failed INSERT or UPDATE
    ''' throws after re-enabling the main form; a failed blob write returns False. Using the shared
    ''' data manager also updates the scale's customer date, and refresh calls OnRefresh. Each exit
    ''' re-enables nFMain when disable_main_form was True.
    ''' </summary>
    Public Function Save(Optional ByVal dm As DataManager = Nothing, Optional ByVal disable_main_form As Boolean = True, Optional ByVal refresh As Boolean = True) As Boolean
        If disable_main_form Then
            nFMain.Enabled = False
        End If

        Dim sSQL As String
        Dim dta As DataManager
        If dm Is Nothing Then
            dta = DataManager.getSingletonDataManager
        Else
            dta = dm
        End If
        ' Options are refreshed from the printer object on every save. With no printer name and no
        ' printer object, mOptions keeps its current value.
        If mPrinterObj Is Nothing AndAlso mPrinter <> "" Then mPrinterObj = New Printer(mPrinter)
        If mPrinterObj IsNot Nothing Then mOptions = mPrinterObj.SetPrinterOptions()
        ' Non-raw formats get the "@[300]" end escape appended once. DataSize becomes the byte
        ' count of mData in the printer encoding, or Encoding.Default, which is the encoding used
        ' for the blob below, so LoadData later reads the whole blob.
        If mRaw = False AndAlso SAVE_AS_RAW Then
            If mData Is Nothing Then mData = ""
            If Not mData.EndsWith("@[300]") Then
                mData += "@[300]"
            End If
            Dim textEncoding As Encoding
            If mPrinterObj IsNot Nothing Then
                textEncoding = mPrinterObj.Encoding
            Else
                textEncoding = Encoding.Default
            End If
            Dim bufferdata() As Byte = textEncoding.GetBytes(mData)
            mDataSize = bufferdata.Length
        End If
        ' ID 0 marks a format that is not yet in the table.
        If m_ID = 0 Then
            sSQL = "INSERT INTO VECTORS (VEC_NAME, ID_SCL,  VEC_NOTES, VEC_NUMBER, PRINTER, VEC_NUMBERS, VEC_TERM, VEC_OPTIONS, VEC_RAW, VEC_DATASIZE) VALUES ( '" & _
            dta.FormatSQL(CText.ToUnicode(m_Name.ToString)) & _
            "'," & _
            m_Scale.ID.ToString & _
            ",'" & _
            dta.FormatSQL(CText.ToUnicode(m_Notes.ToString)) & _
            "'," & _
            dta.FormatSQL(m_Number.ToString) & _
            ",'" & dta.FormatSQL(mPrinter.ToString) & _
            "','" & dta.FormatSQL(m_Intervals & "") & _
            "','" & dta.FormatSQL(mTerm & "") & _
            "','" & dta.FormatSQL(mOptions & "") & _
            "'," & mRaw.ToString() & _
            "," & mDataSize.ToString() & _
            ")"
            If dta.ExecuteCommand(sSQL) Then
                ' The new ID is taken as the largest ID in VECTORS and kept in m_ID, so the
                ' VEC_DATA update below and later UPDATEs target this row.
                m_ID = CInt(dta.ExecuteScalar("SELECT Max(ID) as MAXID From VECTORS"))
            Else
                'caso in cui non riesce ad inserire
                If disable_main_form Then
                    nFMain.Enabled = True
                End If
                ' The message from DataManager.DBErrorMessage is placed between line breaks in the
                ' exception text.
                Throw New Exception("Cannot Save Data!" & Chr(13) & Chr(10) & "(" & DataManager.DBErrorMessage & ")" & Chr(13) & Chr(10))
            End If
        Else

            ' Same columns as the INSERT, matched by ID. Name and notes go through
            ' CText.ToUnicode, which Load reverses with FromUnicode.
            If Not dta.ExecuteCommand("UPDATE VECTORS SET VEC_NAME = '" & _
            dta.FormatSQL(CText.ToUnicode(m_Name.ToString)) & _
            "', ID_SCL = " & _
            m_Scale.ID.ToString & _
            ", VEC_NUMBER = " & m_Number.ToString & _
            ", VEC_NOTES = '" & _
            dta.FormatSQL(CText.ToUnicode(m_Notes.ToString)) & _
            "', PRINTER = '" & dta.FormatSQL(mPrinter.ToString) & _
            "', VEC_NUMBERS = '" & dta.FormatSQL(m_Intervals & "") & _
            "', VEC_TERM = '" & dta.FormatSQL(mTerm & "") & _
            "', VEC_OPTIONS = '" & dta.FormatSQL(mOptions & "") & _
            "', VEC_RAW = " & mRaw & _
            ", VEC_DATASIZE = " & mDataSize.ToString() & _
            " WHERE ID = " & m_ID.ToString & " ") Then

                If disable_main_form Then
                    nFMain.Enabled = True
                End If
                Throw New Exception("Cannot Save Data!" & Chr(13) & Chr(10) & "(" & DataManager.DBErrorMessage & ")" & Chr(13) & Chr(10))
            End If
        End If
        'salvataggio della stringa
        If mRaw OrElse SAVE_AS_RAW Then
            Try
                ' The blob is passed as a binary parameter rather than as SQL text. OLE DB binds
                ' parameters by position, so the single parameter fills the placeholder.
                Dim cmd As New OleDbCommand("UPDATE VECTORS SET VEC_DATA = @file WHERE ID = " & m_ID.ToString, dta.Connection())
                Dim param As OleDbParameter = cmd.Parameters.Add("@file", OleDbType.Binary)
                Dim textEncoding As Encoding
                If mPrinterObj IsNot Nothing Then
                    textEncoding = mPrinterObj.Encoding
                Else
                    textEncoding = System.Text.Encoding.Default
                End If
                ' Encoded with the same encoding as DataSize above, so for non-raw data the stored
                ' byte count equals DataSize.
                Dim bytes() As Byte = textEncoding.GetBytes(mData)
                param.Value = bytes

                cmd.ExecuteNonQuery()
            Catch e As Exception
                ' Only supervisor mode shows the error. In every mode the method re-enables the
                ' form and returns False, after the INSERT or UPDATE above has already been
                ' stored.
                If MMain.Mode = MMain.ModeFunction.Supervisor Then
                    MessageBox.Show(e.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                If disable_main_form Then
                    nFMain.Enabled = True
                End If
                Return False
            End Try
        End If
        ' With a caller-supplied data manager, the customer date is left to the caller.
        If dm Is Nothing Then
            m_Scale.UpdateCustomerDate()
        End If
        If refresh Then
            OnRefresh()
        End If

        If disable_main_form Then
            nFMain.Enabled = True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the given text straight into VEC_DATA for the current ID as ASCII bytes, so
    ''' characters outside ASCII become "?". DataSize and mData are not changed, although LoadData
    ''' reads back DataSize bytes. Returns False on any exception; the customer date is updated only
    ''' when the shared data manager is used.
    ''' </summary>
    Public Function SaveData(ByVal data As String, Optional ByVal dm As DataManager = Nothing) As Boolean
        Dim dataMgr As DataManager
        If dm Is Nothing Then
            dataMgr = DataManager.getSingletonDataManager
        Else
            dataMgr = dm
        End If
        'salvataggio della stringa
        Try
            Dim cmd As New OleDbCommand("UPDATE VECTORS SET VEC_DATA = @file WHERE ID = " & m_ID.ToString, dataMgr.Connection())
            Dim param As OleDbParameter = cmd.Parameters.Add("@file", OleDbType.Binary)
            Dim ascii As New ASCIIEncoding()
            Dim bytes() As Byte = ascii.GetBytes(data)
            param.Value = bytes
            cmd.ExecuteNonQuery()

            If dm Is Nothing Then
                m_Scale.UpdateCustomerDate()
            End If
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function


#Region "Base Member"
    ''' <summary>
    ''' List view entry: the name, with the notes as sub-item; Tag holds this object so selection
    ''' handlers can get it back.
    ''' </summary>
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim item As New ListViewItem

            item.Text = m_Name
            item.SubItems.Add(m_Notes)
            item.ImageIndex = 5

            item.Tag = Me
            Return item
        End Get
    End Property

    Private Const DTXT_PRN_EDIT As String = "Edit selected print format"
    Private Const DTXT_PRN_PRINT As String = "Print selected print format"
    Private Const DTXT_PRINT_FORMAT_PW As String = "Insert the print format password"
    Private Const DTXT_PRINT_WRONG_PW As String = "Wrong password"
    ''' <summary>
    ''' Only a single selection gets a menu entry, and instances of Basic or DisplayFormat get none.
    ''' Any other format gets a Print item whose text comes from the dictionary, with DTXT_PRN_PRINT
    ''' as fallback.
    ''' </summary>
    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As ContextMenu
        Get
            Dim cm As New ContextMenu
            If Not multi Then
                If TypeOf Me Is Basic OrElse TypeOf Me Is DisplayFormat Then

                Else
                    cm.MenuItems.Add(FMain.Dictionary.GetText("TXT_PRN_PRINT", DTXT_PRN_PRINT), AddressOf m_MenuPrint_Click)
                End If
            End If

            Return cm
        End Get
    End Property
    Private Sub m_MenuPrint_Click(ByVal sender As Object, ByVal e As EventArgs)
        Print()
    End Sub
    Private Sub m_MenuEdit_Click(ByVal sender As Object, ByVal e As EventArgs)
        EditItem()
    End Sub

    Public Overrides ReadOnly Property IDChild() As Integer
        Get
            Return m_ID
        End Get
    End Property

    Public Overrides Property RtfData() As String
        Get
            ' Renders the format through Preview into Data.txt in the startup folder and returns
            ' that file's text. Returns an empty string when Preview fails or the file cannot be
            ' read.
            If Preview(Application.StartupPath & "\Data.txt") Then
                Try
                    Return File.ReadAllText(Application.StartupPath & "\Data.txt")
                Catch ex As Exception
                    Return ""
                End Try
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' Assigning text replaces the whole format: stored rows are deleted in the database
            ' and in memory, the text is parsed, and the record is saved with DisableMainOnSave.
            Reset()
            If mRaw = False Then


                Dim tempfile As String = Application.StartupPath & "\Data.txt"
                Dim exp As New FileInfo(tempfile)
                Try
                    exp.Delete()
                Catch ex As Exception

                End Try
                exp = Nothing
                ' WriteFile writes UTF-16 with a byte order mark, which File.ReadAllText in Import
                ' detects, so the text reaches Convert unchanged; save True stores each imported
                ' row.
                WriteFile(tempfile, Value)
                Import(tempfile, True)
            End If
            ' Apart from the row import, SAVE_AS_RAW keeps the text in mData after passing it
            ' through the printer encoding, with DataSize set to the encoded byte count.
            If SAVE_AS_RAW Then
                Dim unicode As New UnicodeEncoding
                Dim ansicp As Encoding
                If Not mPrinterObj Is Nothing Then
                    ansicp = mPrinterObj.Encoding
                Else
                    ansicp = System.Text.Encoding.Default
                End If

                Dim unicodeBytes() As Byte = unicode.GetBytes(Value)
                Dim ansiBytes() As Byte = Encoding.Convert(unicode, ansicp, unicodeBytes)
                mData = ansicp.GetString(ansiBytes)
                mDataSize = ansiBytes.Length
            End If
            ' Save reads the mData and DataSize just set and, being called without a data manager,
            ' also updates the customer date.
            Save(Nothing, mDisableMainOnSave)

        End Set
    End Property


    ''' <summary>
    ''' Deletes this format's rows in the ROWS table and empties the in-memory list; DeleteRows does
    ''' only the first of these and Clear only the second.
    ''' </summary>
    Public Sub Reset()
        DataManager.getSingletonDataManager.ExecuteCommand("DELETE * From [ROWS] WHERE ID_VEC = " & m_ID & " ")
        m_PrintRows.Clear()
    End Sub
    Public Sub DeleteRows()
        DataManager.getSingletonDataManager.ExecuteCommand("DELETE * From [ROWS] WHERE ID_VEC = " & m_ID & " ")
    End Sub

    Public Sub Clear()
        m_PrintRows.Clear()
    End Sub
    ''' <summary>
    ''' Turns one row value back into the text syntax Convert parses. CR and LF stay as characters,
    ''' other values below 32 become "@[n]", and 32..299 become the character itself. Print blocks
    ''' from PrintBlocksStart up to ParameterPrintBlocksStart become "@[n]", and values at or above
    ''' ParameterPrintBlocksStart are unpacked into "@[block;param]". Any other value, such as 300
    ''' when both starts are 0, gives an empty string.
    ''' </summary>
    Private Function AddBlock(ByVal block As Integer) As String
        Dim Result As String = ""
        Dim pb1 As Integer = m_Scale.PrintBlocksStart()
        Dim pb2 As Integer = m_Scale.ParameterPrintBlocksStart()

        If block = 13 OrElse block = 10 Then
            Result = ChrW(block)
        ElseIf block < 32 Then
            ' For example, value 7 gives "@[7]", while value 65 falls to the next branch and gives
            ' "A".
            Result = "@[" & block.ToString & "]"
        ElseIf block < 300 Then
            Result = ChrW(block)
        ElseIf pb1 > 0 AndAlso block >= pb1 AndAlso (pb2 = 0 OrElse block < pb2) Then
            Result = "@[" & block.ToString & "]"
        ElseIf pb2 > 0 AndAlso block >= pb2 Then
            ' Reverse of the packing in Convert. With ParameterPrintBlocksStart 400, 35845 \ 256 =
            ' 140, 140 + 400 - 128 = 412, and 35845 Mod 256 = 5, giving "@[412;5]".
            Result = "@[" & ((block \ 256) + pb2 - 128).ToString & ";" & (block Mod 256).ToString & "]"
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Reads one format from the scale over the serial port into the row list. Scales flagged by
    ''' m_Scale's support property use the block protocol in ReadEx. Otherwise rows are fetched one
    ''' at a time until the end value 300, the row limit, a failed read or StopWorking. Returns
    ''' False if any row read failed. no_format is set when the last row read reported error number
    ''' 2, and non-raw formats with SAVE_AS_RAW get mData rebuilt from the rows.
    ''' </summary>
    Public Function Read(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal VectorNumber As Integer, ByVal printername As String, ByVal setbaudrate As Boolean, ByVal restorebaudrate As Boolean, ByRef no_format As Boolean, ByRef show_message As Boolean, ByVal selected_baudrate As Integer) As Boolean
        no_format = False
        show_message = True
        mStop = False
        If m_Scale.MotorolaSupport Then
            Return ReadEx(m_Serial, VectorNumber, printername, setbaudrate, restorebaudrate, no_format, show_message, selected_baudrate)
        End If
        Dim Param As PrintRow
        Dim line As String
        Dim result As Boolean = True
        Try
            ' Old rows are deleted from the database and from memory before reading; errors here
            ' are ignored, so the read still runs.
            Reset()
        Catch ex As Exception
        End Try
        ' At most 512 rows are read, or 50 for vector number 100.
        Dim outdexmax As Integer = 512
        If VectorNumber = 100 Then outdexmax = 50
        Do

            m_Number = VectorNumber
            ' Each new row gets the next free index. The scale-side number is one less than
            ' VectorNumber, except that 100 is sent unchanged.
            Param = New PrintRow(m_ID, m_PrintRows.Count(), VectorNumber - 1)
            Param.PrinterName = printername
            RaiseEvent Message("Row " & Param.Index())
            If VectorNumber <> 100 Then
                result = result And Param.Read(m_Serial, VectorNumber - 1)
            Else
                result = result And Param.Read(m_Serial, VectorNumber)
            End If
            RaiseEvent Message("Row " & Param.Index() & " RECEIVED")
            RaiseEvent OnProgress(m_PrintRows.Count() * 100 \ outdexmax & "%")
            ' A failed row is not added, and result stays False for the rest of the call. The row
            ' holding 300 is added, and it ends the loop.
            If result Then m_PrintRows.Add(Param)
        Loop While Not Param.Value() = 300 And m_PrintRows.Count() < outdexmax And result And Not mStop
        ' The error of the last row read becomes this object's LastException, with context
        ' "FORMAT".
        mException = New PrintVectorException(Param.LastException().Number(), "FORMAT")
        If Param.LastException.Number() = 2 Then
            no_format = True
        ElseIf mRaw = False AndAlso SAVE_AS_RAW Then
            mData = ""
            For Each oprtrow As PrintRow In Me.PrintRows
                mData &= AddBlock(oprtrow.Value)
            Next
            If mData IsNot Nothing Then
                mDataSize = mData.Length
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Block protocol for reading a format. It selects the format with a set-format command,
    ''' retried with baud switching and an optional password unlock. It then reads the data length
    ''' with a header request and reads the data in chunks of 16 plus a final shorter chunk. Each
    ''' 4-hex-digit group in a reply becomes one value: a row for non-raw formats, a character in
    ''' mData for raw ones. Failure paths restore the selected baud rate when restorebaudrate is set
    ''' and return False.
    ''' </summary>
    Private Function ReadEx(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal VectorNumber As Integer, ByVal printername As String, ByVal setbaudrate As Boolean, ByVal restorebaudrate As Boolean, ByRef no_format As Boolean, ByRef show_message As Boolean, ByVal selected_baudrate As Integer) As Boolean
        no_format = False
        show_message = True
        ' The printer name passed in is used only when the format has none.
        If mPrinter = "" Then
            mPrinter = printername
        End If
        Dim Param As PrintRow
        Dim line As String
        Dim i As Integer
        Dim m_CommCMDSetFormat As CommCommandSetFormat
        Dim m_UnlockCMD As CommCommandUnlockPassword
        ' Retry pattern used throughout ReadEx and WriteEx: three attempts. From the second
        ' attempt on, if the port is not at selected_baudrate, it is switched and given two
        ' seconds. An attempt made right after a switch never counts as success, and a switch on
        ' the last attempt raises the counter so that one more attempt runs at the new speed.
        Dim retry As Integer = 3
        Dim switchingspeed As Boolean
        Do
            switchingspeed = False
            If retry < 3 Then
                If m_Serial.Port232.BaudRate <> selected_baudrate Then
                    m_Serial.SetBaudRate(selected_baudrate)
                    System.Threading.Thread.Sleep(2000)
                    If retry = 1 Then
                        retry = 2

                    End If
                    switchingspeed = True
                End If
            End If
            m_CommCMDSetFormat = New CommCommandSetFormat(m_Serial, VectorNumber)
            m_CommCMDSetFormat.Start(3000)
            While Not m_CommCMDSetFormat.Done
                System.Threading.Thread.Sleep(10)
            End While
            retry -= 1
            ' Error number 3 also ends this first loop, because it is handled below by asking
            ' whether the scale is in its setup environment.
            If (m_CommCMDSetFormat.LastException.Number = 0 Or m_CommCMDSetFormat.LastException.Number = 3) AndAlso Not switchingspeed Then
                Exit Do
            End If
        Loop While retry > 0
        ' From here on, LastException reflects the set-format result unless a later step
        ' overwrites it.
        mException = New PrintVectorException(m_CommCMDSetFormat.LastException.Number, "FORMAT")
        Select Case m_CommCMDSetFormat.LastException.Number
            Case 3
                'scala inserita come dispositivo
                'verificare se esiste la procedura setup ele se si chiederla subito

                Select Case FSetup.IsScaleInSetupEnvironment(True, m_Serial, False)
                    ' In setup, the selection is retried, this time accepting only error 0.
                    Case FSetup.INSETUP_ANSWER.SCALE_IN_SETUP

                        retry = 3
                        Do
                            switchingspeed = False
                            If retry < 3 Then
                                If m_Serial.Port232.BaudRate <> selected_baudrate Then
                                    m_Serial.SetBaudRate(selected_baudrate)
                                    System.Threading.Thread.Sleep(2000)
                                    If retry = 1 Then
                                        retry = 2

                                    End If
                                    switchingspeed = True
                                End If
                            End If
                            m_CommCMDSetFormat = New CommCommandSetFormat(m_Serial, VectorNumber)
                            m_CommCMDSetFormat.Start(3000)
                            While Not m_CommCMDSetFormat.Done
                                System.Threading.Thread.Sleep(10)
                            End While
                            retry -= 1
                            If m_CommCMDSetFormat.LastException.Number = 0 AndAlso Not switchingspeed Then
                                Exit Do
                            End If
                        Loop While retry > 0
                        ' Error 7 after the reselection starts the password prompt. Other errors
                        ' fall through to the data read, which runs only for error 0.
                        If m_CommCMDSetFormat.LastException.Number = 7 Then


                            Dim passwrod As String = ""
                            ' The prompt uses the dictionary text, with DTXT_PRINT_FORMAT_PW as
                            ' fallback. When Execute fails or the answer is empty, show_message is
                            ' set to False and the method returns False.
                            Dim ft As New FText(Dallaza.Product.ProductName, FMain.Dictionary.GetText("TXT_PRINT_FORMAT_PW", DTXT_PRINT_FORMAT_PW), "")
                            If ft.Execute AndAlso ft.Value <> "" Then
                                passwrod = ft.Value()
                            Else
                                passwrod = ""
                            End If
                            If passwrod = "" Then
                                show_message = False
                                If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                                    m_Serial.SetBaudRate(selected_baudrate)
                                End If
                                Return False
                            Else
                                Dim pw As Integer = 0
                                ' The password must parse as an Integer; anything else ends the
                                ' read the same way as an empty answer.
                                If Not Integer.TryParse(passwrod, pw) Then
                                    'errore
                                    show_message = False
                                    If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                                        m_Serial.SetBaudRate(selected_baudrate)
                                    End If
                                    Return False
                                Else
                                    ' The unlock command is sent at the selected baud rate, after
                                    ' a two-second pause if the rate had to change, and gets a
                                    ' 5000 ms timeout.
                                    If m_Serial.Port232.BaudRate <> selected_baudrate Then
                                        m_Serial.SetBaudRate(selected_baudrate)
                                        System.Threading.Thread.Sleep(2000)
                                    End If
                                    m_UnlockCMD = New CommCommandUnlockPassword(m_Serial, pw)
                                    m_UnlockCMD.Start(5000)
                                    While Not m_UnlockCMD.Done
                                        System.Threading.Thread.Sleep(10)
                                    End While
                                    ' A successful unlock reselects the format with a fresh retry
                                    ' count; a failed one shows the wrong-password message and
                                    ' returns False.
                                    If m_UnlockCMD.LastException.Number = 0 Then
                                        retry = 3
                                        Do
                                            switchingspeed = False
                                            If retry < 3 Then
                                                If m_Serial.Port232.BaudRate <> selected_baudrate Then
                                                    m_Serial.SetBaudRate(selected_baudrate)
                                                    System.Threading.Thread.Sleep(2000)
                                                    If retry = 1 Then
                                                        retry = 2

                                                    End If
                                                    switchingspeed = True
                                                End If
                                            End If

                                            m_CommCMDSetFormat = New CommCommandSetFormat(m_Serial, VectorNumber)
                                            m_CommCMDSetFormat.Start(3000)
                                            While Not m_CommCMDSetFormat.Done
                                                System.Threading.Thread.Sleep(10)
                                            End While
                                            retry -= 1
                                            If m_CommCMDSetFormat.LastException.Number = 0 AndAlso Not switchingspeed Then
                                                Exit Do
                                            End If
                                        Loop While retry > 0
                                    Else
                                        MessageBox.Show(FMain.Dictionary.GetText("TXT_PRINT_WRONG_PW", DTXT_PRINT_WRONG_PW), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        show_message = False
                                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                                            m_Serial.SetBaudRate(selected_baudrate)
                                        End If
                                        Return False
                                    End If
                                End If
                            End If
                        End If

                    ' Not in setup: show_message is set to False, the baud rate is restored when
                    ' asked, and the method returns False.
                    Case FSetup.INSETUP_ANSWER.SCALE_NON_IN_SETUP
                        show_message = False

                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                        End If
                        Return False
                    Case Else
                        ' Any other answer stores error -1 with context "FORMAT" before returning
                        ' False.
                        mException = New PrintVectorException(-1, "FORMAT")
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                        End If
                        Return False
                End Select
            ' The scale asks for a password straight away; the steps match the ones used after the
            ' setup check.
            Case 7
                Dim passwrod As String = ""
                Dim ft As New FText(Dallaza.Product.ProductName, FMain.Dictionary.GetText("TXT_PRINT_FORMAT_PW", DTXT_PRINT_FORMAT_PW), "")
                If ft.Execute AndAlso ft.Value <> "" Then
                    passwrod = ft.Value()
                Else
                    passwrod = ""
                End If
                If passwrod = "" Then
                    show_message = False
                    If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                        m_Serial.SetBaudRate(selected_baudrate)
                    End If
                    Return False
                Else
                    Dim pw As Integer = 0
                    If Not Integer.TryParse(passwrod, pw) Then
                        'errore
                        show_message = False
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                        End If
                        Return False
                    Else
                        If m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                            System.Threading.Thread.Sleep(2000)
                        End If
                        m_UnlockCMD = New CommCommandUnlockPassword(m_Serial, pw)
                        m_UnlockCMD.Start(5000)
                        While Not m_UnlockCMD.Done
                            System.Threading.Thread.Sleep(10)
                        End While
                        If m_UnlockCMD.LastException.Number = 0 Then
                            retry = 3
                            Do
                                switchingspeed = False
                                If retry < 3 Then
                                    If m_Serial.Port232.BaudRate <> selected_baudrate Then
                                        m_Serial.SetBaudRate(selected_baudrate)
                                        System.Threading.Thread.Sleep(2000)
                                        If retry = 1 Then
                                            retry = 2

                                        End If
                                        switchingspeed = True
                                    End If
                                End If

                                m_CommCMDSetFormat = New CommCommandSetFormat(m_Serial, VectorNumber)
                                m_CommCMDSetFormat.Start(3000)
                                While Not m_CommCMDSetFormat.Done
                                    System.Threading.Thread.Sleep(10)
                                End While
                                retry -= 1
                                If m_CommCMDSetFormat.LastException.Number = 0 AndAlso Not switchingspeed Then
                                    Exit Do
                                End If
                            Loop While retry > 0
                        Else
                            MessageBox.Show(FMain.Dictionary.GetText("TXT_PRINT_WRONG_PW", DTXT_PRINT_WRONG_PW), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            show_message = False
                            If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                                m_Serial.SetBaudRate(selected_baudrate)
                            End If
                            Return False
                        End If
                    End If
                End If
        End Select
        ' Only a format selected with error 0 is read. Otherwise the final Else restores the baud
        ' rate when asked and sets no_format for error 2.
        If m_CommCMDSetFormat.LastException.Number = 0 Then
            Dim m_CommCMDGetMot As CommCommandGetMot
            retry = 3
            Do
                switchingspeed = False
                ' The header request, with second argument True, returns the data length. If it
                ' fails while the port is off the selected rate, the rate is switched and the
                ' counter is set to 4, which the decrement turns back into three fresh attempts.
                m_CommCMDGetMot = New CommCommandGetMot(m_Serial, True)
                m_CommCMDGetMot.StartAndWaitTimeOut()
                mException = New PrintVectorException(m_CommCMDGetMot.LastException.Number, "GETMOT")
                Select Case m_CommCMDGetMot.LastException.Number
                    Case 0

                    Case Else
                        If m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                            retry = 4
                            switchingspeed = True
                        End If
                End Select
                retry -= 1
                If m_CommCMDGetMot.LastException.Number = 0 AndAlso Not switchingspeed Then
                    Exit Do
                End If
            Loop While retry > 0
            If m_CommCMDGetMot.LastException.Number = 0 Then
                Dim length As Integer = m_CommCMDGetMot.Length
                ' The high baud rate is set only after the header read, so the exchange above is
                ' not affected.
                If setbaudrate Then
                    m_Scale.SetHighBaudRate(m_Serial)
                End If
                Dim si As String = "" 'qui devo mettere il singolo byte
                ' Full chunks: chunk i asks for 16 at offset (i - 1) * 16. A length of 40 gives
                ' two chunks at offsets 0 and 16, and leaves 8 for the final chunk at offset 32.
                For i = 1 To length \ 16
                    RaiseEvent OnProgress(i * 100 \ (length \ 16) & "%")
                    retry = 3
                    Dim scmd As CommCommandGetMot
                    Do
                        switchingspeed = False
                        scmd = New CommCommandGetMot(m_Serial, False, 16, (i - 1) * 16)
                        scmd.StartAndWaitTimeOut()
                        mException = New PrintVectorException(scmd.LastException.Number, "GETMOT")
                        Select Case scmd.LastException.Number
                            Case 0

                            Case Else
                                If m_Serial.Port232.BaudRate <> selected_baudrate Then
                                    m_Serial.SetBaudRate(selected_baudrate)
                                    retry = 4
                                    switchingspeed = True
                                End If
                        End Select
                        retry -= 1
                        If scmd.LastException.Number = 0 AndAlso Not switchingspeed Then
                            Exit Do
                        End If
                    Loop While retry > 0
                    If scmd.LastException.Number = 0 Then
                        Try
                            Dim unicode As New UnicodeEncoding
                            Dim ansicp As Encoding
                            ' Reading PrinterObj creates the printer object if it is missing, so
                            ' this test always finds one and its encoding is used.
                            If Not PrinterObj Is Nothing Then
                                ansicp = mPrinterObj.Encoding
                            Else
                                ansicp = System.Text.Encoding.Default
                            End If

                            For p As Integer = 0 To scmd.Stream.Length - 1 Step 4
                                If Not mRaw Then
                                    Param = New PrintRow(m_ID, m_PrintRows.Count(), VectorNumber)
                                    Param.PrinterName = printername
                                    ' Each value is four hex digits with the low byte first:
                                    ' "2C01" is read as &H012C = 300.
                                    Param.Value = CInt("&H" & scmd.Stream.Substring(p + 2, 2).ToString() & scmd.Stream.Substring(p, 2).ToString())
                                    m_PrintRows.Add(Param)
                                Else
                                    Dim intdata As Integer = CInt("&H" & scmd.Stream.Substring(p + 2, 2).ToString() & scmd.Stream.Substring(p, 2).ToString)
                                    ' Raw formats keep only the low byte and decode it from the
                                    ' printer encoding into a character.
                                    Dim bytedata() As Byte = {intdata Mod 256}
                                    Dim ansiBytes() As Byte = Encoding.Convert(ansicp, unicode, bytedata)
                                    Dim ansiString As String = unicode.GetString(ansiBytes)
                                    si &= ansiString
                                End If
                            Next
                        Catch ex As Exception
                            ' If parsing a chunk fails, a CommCommandRelf is started with a 1000
                            ' ms timeout. The read stops with False only when that command has no
                            ' Value; otherwise the next chunk is fetched.
                            Dim m_CommCMDRelf As New CommCommandRelf(m_Serial)
                            m_CommCMDRelf.Start(1000)
                            If m_CommCMDRelf.Value Is Nothing Then
                                If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                                    m_Serial.SetBaudRate(selected_baudrate)
                                End If

                                Return False
                            End If
                        End Try
                        scmd = Nothing
                    Else
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                        End If

                        Return False
                    End If
                    ' StopWorking is honoured after each full chunk, and the baud rate is restored
                    ' as on the other failure paths.
                    If mStop Then
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                        End If

                        Return False
                    End If
                Next
                ' Raw text read so far is stored now; the final chunk below appends to the same
                ' buffer and stores it again.
                If mRaw Then mData = si
                If mRaw Then mDataSize = mData.Length
                ' When the length is a multiple of 16, this part is skipped, and the common tail
                ' at the end of the method finishes the read.
                If length Mod 16 <> 0 Then
                    retry = 3
                    Dim scmd As CommCommandGetMot
                    Do
                        switchingspeed = False
                        scmd = New CommCommandGetMot(m_Serial, False, length Mod 16, (length \ 16) * 16)
                        scmd.StartAndWaitTimeOut()
                        mException = New PrintVectorException(scmd.LastException.Number, "GETMOT")
                        Select Case scmd.LastException.Number
                            Case 0

                            Case Else
                                If m_Serial.Port232.BaudRate <> selected_baudrate Then
                                    m_Serial.SetBaudRate(selected_baudrate)
                                    retry = 4
                                    switchingspeed = True
                                End If
                        End Select
                        retry -= 1
                        If scmd.LastException.Number = 0 AndAlso Not switchingspeed Then
                            Exit Do
                        End If
                    Loop While retry > 0
                    If scmd.LastException.Number = 0 Then
                        For p As Integer = 0 To scmd.Stream.Length - 1 Step 4
                            If Not mRaw Then
                                Param = New PrintRow(m_ID, m_PrintRows.Count(), VectorNumber)
                                Param.PrinterName = printername
                                Param.Value = CInt("&H" & scmd.Stream.Substring(p + 2, 2).ToString() & scmd.Stream.Substring(p, 2).ToString())
                                m_PrintRows.Add(Param)
                            Else
                                Dim intdata As Integer = CInt("&H" & scmd.Stream.Substring(p + 2, 2).ToString() & scmd.Stream.Substring(p, 2).ToString)
                                ' In the final chunk, raw values below 256 are appended directly
                                ' as characters, without the printer-encoding decode used for full
                                ' chunks.
                                If intdata < 256 Then
                                    si &= ChrW(intdata)
                                End If
                            End If
                        Next
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                        End If
                        If mRaw Then mData = si
                        If mRaw Then mDataSize = mData.Length
                        ' Non-raw formats with SAVE_AS_RAW get mData rebuilt from the rows. Each
                        ' character is squeezed into one byte, and a character above 255 fails the
                        ' conversion and becomes 0. The bytes are then decoded with the printer
                        ' encoding, and DataSize is the character count of the result.
                        If mRaw = False AndAlso SAVE_AS_RAW Then
                            mData = ""
                            For Each oprtrow As PrintRow In Me.PrintRows
                                mData &= AddBlock(oprtrow.Value)
                            Next
                            If mData IsNot Nothing Then
                                Dim bytedata(mData.Length - 1) As Byte
                                For i3 As Integer = 0 To mData.Length - 1
                                    Try
                                        bytedata(i3) = CType(AscW(mData.Substring(i3, 1)), Byte)
                                    Catch ex As Exception
                                        bytedata(i3) = 0
                                    End Try
                                Next
                                Dim tempprinter As Printer
                                If Not mPrinterObj Is Nothing Then
                                    tempprinter = mPrinterObj
                                Else
                                    tempprinter = New Printer(mPrinter)
                                End If
                                mData = tempprinter.Encoding.GetString(bytedata)
                                mDataSize = mData.Length
                            End If
                        End If
                        Return True
                    Else
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                            m_Serial.SetBaudRate(selected_baudrate)
                        End If

                        Return False
                    End If
                End If
            Else
                If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                    m_Serial.SetBaudRate(selected_baudrate)
                End If

                Return False
            End If
        Else
            If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
                m_Serial.SetBaudRate(selected_baudrate)
            End If
            ' Error number 2 from the format selection is reported through no_format.
            If m_CommCMDSetFormat.LastException.Number = 2 Then
                no_format = True
            End If
            Return False
        End If
        ' Common tail when there was no remainder chunk: the baud rate is restored when asked, and
        ' mData is rebuilt exactly as in the branch above.
        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baudrate Then
            m_Serial.SetBaudRate(selected_baudrate)
        End If
        If mRaw = False AndAlso SAVE_AS_RAW Then
            mData = ""
            For Each oprtrow As PrintRow In Me.PrintRows
                mData &= AddBlock(oprtrow.Value)
            Next
            If mData IsNot Nothing Then
                Dim bytedata(mData.Length - 1) As Byte
                For i3 As Integer = 0 To mData.Length - 1
                    Try
                        bytedata(i3) = CType(AscW(mData.Substring(i3, 1)), Byte)
                    Catch ex As Exception
                        bytedata(i3) = 0
                    End Try

                Next
                Dim tempprinter As Printer
                If Not mPrinterObj Is Nothing Then
                    tempprinter = mPrinterObj
                Else
                    tempprinter = New Printer(mPrinter)
                End If
                mData = tempprinter.Encoding.GetString(bytedata)
                mDataSize = mData.Length
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sends the row list to the scale. Scales flagged by m_Scale's support property go through
    ''' WriteEx, except for vector 100 unless the scale has COM formats. Otherwise rows are written
    ''' one by one while a 16-bit checksum is accumulated, and vector 100 also gets the checksum's
    ''' low byte as an extra row. Returns False at the first row that fails, with its index in
    ''' LastException.
    ''' </summary>
    Public Function Write(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal VectorNumber As Integer, ByVal setbaudrate As Boolean, ByVal restorebaudrate As Boolean, ByRef show_message As Boolean, ByVal selected_baud As Integer) As Boolean
        ' Declared outside the loop so that it still holds the last row afterwards, which the
        ' checksum step reuses.
        Dim Param As PrintRow = Nothing
        Dim VectorChekSum As Integer = &H5555 ' &H5555 is the initial value described in the ABL manual
        Dim printnumber As Integer = VectorNumber
        Dim offset As Integer
        mStop = False
        show_message = True
        If m_Scale.MotorolaSupport And (VectorNumber <> 100 OrElse m_Scale.HasComFormats) Then
            Return WriteEx(m_Serial, VectorNumber, setbaudrate, restorebaudrate, show_message, selected_baud)
        End If
        ' Scale-side numbering is one less than VectorNumber, except that vector 100 is sent as
        ' 100.
        If VectorNumber <> 100 Then
            printnumber = VectorNumber - 1
        End If
        For Each Param In Me.PrintRows()

            ' For example, rows 65 and 300 give &H5555 + 365 = 22210 (&H56C2), whose low byte 194
            ' is sent as the checksum for vector 100.
            VectorChekSum = (VectorChekSum + Param.Value) And &HFFFF
            RaiseEvent Message("Row " & Param.Index())
            ' Each row writes itself with the scale-side number and ParameterPrintBlocksStart. On
            ' failure, its error and index form LastException.
            If Not Param.Write(m_Serial, printnumber, Me.Scale().ParameterPrintBlocksStart()) Then
                mException = New PrintVectorException(Param.LastException.Number, "ID=" & Str(Param.Index))
                Return False
            End If
            RaiseEvent Message("Row " & Param.Index() & " SENT")
            RaiseEvent OnProgress(Param.Index() * 100 \ Me.PrintRows.Count() & "%")
            ' StopWorking ends the loop early, but the method still continues below and can return
            ' True.
            If mStop Then Exit For
        Next Param
        RaiseEvent OnProgress("100%")
        ' The checksum goes out as one more row. The last row's object is reused with Index + 1
        ' and the checksum byte, and its original index and value are then restored. At least one
        ' row is needed, since Param is the loop's last row.
        If VectorNumber = 100 Then
            offset = Param.Index()
            Dim valueoffset As Integer = Param.Value
            Param.Value = VectorChekSum And 255
            Param.Index += 1
            Dim cksent As Boolean = Param.Write(m_Serial, printnumber, Me.Scale().ParameterPrintBlocksStart())
            Param.Index = offset
            Param.Value = valueoffset
            If Not cksent Then
                mException = New PrintVectorException(Param.LastException.Number, "ID=" & Str(offset + 1))
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Sends one data line at a byte address with a set command (second argument False) and the
    ''' usual retries. A failed attempt while the port is off the selected rate switches the rate
    ''' and resets the counter to three fresh attempts. Returns False after the final failure,
    ''' restoring the baud rate when asked, and leaves the result in LastException.
    ''' </summary>
    Private Function SendLine(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal line As String, ByVal [add] As Integer, ByVal restorebaudrate As Boolean, ByVal selected_baud As Integer) As Boolean
        Dim m_CommCMDSetMot As CommCommandSetMot
        Dim retry As Integer = 3
        Do
            Dim switchingspeed As Boolean = False
            m_CommCMDSetMot = New CommCommandSetMot(m_Serial, False)
            m_CommCMDSetMot.Address = [add]
            m_CommCMDSetMot.Stream = line
            m_CommCMDSetMot.StartAndWaitTimeOut()
            Select Case m_CommCMDSetMot.LastException.Number
                Case 0

                Case Else
                    If m_Serial.Port232.BaudRate <> selected_baud Then
                        m_Serial.SetBaudRate(selected_baud)
                        retry = 4
                        switchingspeed = True
                    End If
            End Select
            retry -= 1
            If m_CommCMDSetMot.LastException.Number = 0 AndAlso Not switchingspeed Then
                Exit Do
            End If
        Loop While retry > 0
        mException = New PrintVectorException(m_CommCMDSetMot.LastException.Number, "SETMOT")
        If m_CommCMDSetMot.LastException.Number <> 0 Then
            If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                m_Serial.SetBaudRate(selected_baud)
            End If
            Return False
        Else
            m_CommCMDSetMot = Nothing
            Return True
        End If
    End Function
    ''' <summary>
    ''' Block protocol for writing a format. It selects the format with the same retry, setup check
    ''' and password flow as ReadEx, sends the content as hex lines through SendLine, and finishes
    ''' with a set command whose second argument is True. Non-raw formats send each row value as two
    ''' bytes; raw formats send mData as encoded bytes followed by the end value. Returns True only
    ''' when that final command reports error 0.
    ''' </summary>
    Private Function WriteEx(ByVal m_Serial As Dallaza.Communication.SerialPort, ByVal VectorNumber As Integer, ByVal setbaudrate As Boolean, ByVal restorebaudrate As Boolean, ByRef show_message As Boolean, ByVal selected_baud As Integer) As Boolean
        show_message = True
        Dim Param As PrintRow = Nothing
        Dim m_CommCMDSetFormat As CommCommandSetFormat
        Dim m_UnlockCMD As CommCommandUnlockPassword
        Dim mdata20 As String = ""
        Dim actualoffset As Integer = 0
        Dim retry As Integer = 3
        Dim switchingspeed As Boolean
        Do
            switchingspeed = False
            m_CommCMDSetFormat = New CommCommandSetFormat(m_Serial, VectorNumber)
            m_CommCMDSetFormat.Start(2000)
            While Not m_CommCMDSetFormat.Done
                System.Threading.Thread.Sleep(10)

            End While
            ' Unlike ReadEx, the baud check here follows the command, so the attempt that
            ' triggered a switch is discarded and the next one runs at the new speed.
            If retry < 3 Then
                If m_Serial.Port232.BaudRate <> selected_baud Then
                    m_Serial.SetBaudRate(selected_baud)
                    System.Threading.Thread.Sleep(2000)
                    If retry = 1 Then
                        retry = 2

                    End If
                    switchingspeed = True
                End If
            End If
            retry -= 1
            ' Error 3 also leaves the loop so that the setup check below can handle it.
            If (m_CommCMDSetFormat.LastException.Number = 0 OrElse m_CommCMDSetFormat.LastException.Number = 3) AndAlso Not switchingspeed Then
                Exit Do
            End If
        Loop While retry > 0
        mException = New PrintVectorException(m_CommCMDSetFormat.LastException.Number, "FORMAT")
        Select Case m_CommCMDSetFormat.LastException.Number
            Case 3
                'scala inserita come dispositivo
                'verificare se esiste la procedura setup ele se si chiederla subito

                Select Case FSetup.IsScaleInSetupEnvironment(True, m_Serial, False)
                    Case FSetup.INSETUP_ANSWER.SCALE_IN_SETUP

                        retry = 3
                        Do
                            switchingspeed = False
                            m_CommCMDSetFormat = New CommCommandSetFormat(m_Serial, VectorNumber)
                            m_CommCMDSetFormat.Start(2000)
                            While Not m_CommCMDSetFormat.Done
                                System.Threading.Thread.Sleep(10)

                            End While
                            If retry < 3 Then
                                If m_Serial.Port232.BaudRate <> selected_baud Then
                                    m_Serial.SetBaudRate(selected_baud)
                                    System.Threading.Thread.Sleep(2000)
                                    If retry = 1 Then
                                        retry = 2

                                    End If
                                    switchingspeed = True
                                End If
                            End If
                            retry -= 1
                            If m_CommCMDSetFormat.LastException.Number = 0 AndAlso Not switchingspeed Then
                                Exit Do
                            End If
                        Loop While retry > 0
                        If m_CommCMDSetFormat.LastException.Number = 7 Then


                            Dim passwrod As String = ""
                            Dim ft As New FText(Dallaza.Product.ProductName, FMain.Dictionary.GetText("TXT_PRINT_FORMAT_PW", DTXT_PRINT_FORMAT_PW), "")
                            If ft.Execute AndAlso ft.Value <> "" Then
                                passwrod = ft.Value()
                            Else
                                passwrod = ""
                            End If
                            If passwrod = "" Then
                                show_message = False
                                If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                                    m_Serial.SetBaudRate(selected_baud)
                                End If
                                Return False
                            Else
                                Dim pw As Integer = 0
                                If Not Integer.TryParse(passwrod, pw) Then
                                    'errore
                                    show_message = False
                                    If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                                        m_Serial.SetBaudRate(selected_baud)
                                    End If
                                    Return False
                                Else
                                    If m_Serial.Port232.BaudRate <> selected_baud Then
                                        m_Serial.SetBaudRate(selected_baud)
                                        System.Threading.Thread.Sleep(2000)
                                    End If
                                    m_UnlockCMD = New CommCommandUnlockPassword(m_Serial, pw)
                                    m_UnlockCMD.Start(5000)
                                    While Not m_UnlockCMD.Done
                                        System.Threading.Thread.Sleep(10)
                                    End While
                                    If m_UnlockCMD.LastException.Number = 0 Then
                                        retry = 3
                                        Do
                                            switchingspeed = False
                                            If retry < 3 Then
                                                If m_Serial.Port232.BaudRate <> selected_baud Then
                                                    m_Serial.SetBaudRate(selected_baud)
                                                    System.Threading.Thread.Sleep(2000)
                                                    If retry = 1 Then
                                                        retry = 2

                                                    End If
                                                    switchingspeed = True
                                                End If
                                            End If
                                            m_CommCMDSetFormat = New CommCommandSetFormat(m_Serial, VectorNumber)
                                            m_CommCMDSetFormat.Start(3000)
                                            While Not m_CommCMDSetFormat.Done
                                                System.Threading.Thread.Sleep(10)
                                            End While
                                            retry -= 1
                                            If m_CommCMDSetFormat.LastException.Number = 0 AndAlso Not switchingspeed Then
                                                Exit Do
                                            End If
                                        Loop While retry > 0
                                    Else
                                        MessageBox.Show(FMain.Dictionary.GetText("TXT_PRINT_WRONG_PW", DTXT_PRINT_WRONG_PW), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        show_message = False
                                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                                            m_Serial.SetBaudRate(selected_baud)
                                        End If
                                        Return False
                                    End If
                                End If
                            End If
                        End If

                    Case FSetup.INSETUP_ANSWER.SCALE_NON_IN_SETUP
                        show_message = False

                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                            m_Serial.SetBaudRate(selected_baud)
                        End If
                        Return False
                    Case Else
                        mException = New PrintVectorException(-1, "FORMAT")
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                            m_Serial.SetBaudRate(selected_baud)
                        End If
                        Return False
                End Select

            Case 7
                Dim passwrod As String = ""
                Dim ft As New FText(Dallaza.Product.ProductName, FMain.Dictionary.GetText("TXT_PRINT_FORMAT_PW", DTXT_PRINT_FORMAT_PW), "")
                If ft.Execute AndAlso ft.Value <> "" Then
                    passwrod = ft.Value()
                Else
                    passwrod = ""
                End If
                If passwrod = "" Then
                    show_message = False
                    If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                        m_Serial.SetBaudRate(selected_baud)
                    End If
                    Return False
                Else
                    Dim pw As Integer = 0
                    If Not Integer.TryParse(passwrod, pw) Then
                        'errore
                        show_message = False
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                            m_Serial.SetBaudRate(selected_baud)
                        End If
                        Return False
                    Else
                        If m_Serial.Port232.BaudRate <> selected_baud Then
                            m_Serial.SetBaudRate(selected_baud)
                            System.Threading.Thread.Sleep(2000)
                        End If
                        m_UnlockCMD = New CommCommandUnlockPassword(m_Serial, pw)
                        m_UnlockCMD.Start(5000)
                        While Not m_UnlockCMD.Done
                            System.Threading.Thread.Sleep(10)
                        End While
                        If m_UnlockCMD.LastException.Number = 0 Then
                            retry = 3
                            Do
                                switchingspeed = False
                                If retry < 3 Then
                                    If m_Serial.Port232.BaudRate <> selected_baud Then
                                        m_Serial.SetBaudRate(selected_baud)
                                        System.Threading.Thread.Sleep(2000)
                                        If retry = 1 Then
                                            retry = 2

                                        End If
                                        switchingspeed = True
                                    End If
                                End If
                                m_CommCMDSetFormat = New CommCommandSetFormat(m_Serial, VectorNumber)
                                m_CommCMDSetFormat.Start(3000)
                                While Not m_CommCMDSetFormat.Done
                                    System.Threading.Thread.Sleep(10)
                                End While
                                retry -= 1
                                If m_CommCMDSetFormat.LastException.Number = 0 AndAlso Not switchingspeed Then
                                    Exit Do
                                End If
                            Loop While retry > 0
                        Else
                            MessageBox.Show(FMain.Dictionary.GetText("TXT_PRINT_WRONG_PW", DTXT_PRINT_WRONG_PW), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            show_message = False
                            If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                                m_Serial.SetBaudRate(selected_baud)
                            End If
                            Return False
                        End If
                    End If
                End If
        End Select
        ' Data is sent only when the format was selected with error 0; otherwise the baud rate is
        ' restored when asked and False is returned.
        If m_CommCMDSetFormat.LastException.Number = 0 Then
            mdata20 = ""
            ' The high baud rate is set only after the selection exchange has finished.
            If setbaudrate Then
                m_Scale.SetHighBaudRate(m_Serial)
            End If
            Dim m_CommCMDSetMot As CommCommandSetMot
            If Not mRaw Then
                For Each Param In Me.PrintRows()
                    ' Each value becomes four hex digits, low byte first, so 300 becomes "2C01"
                    ' and 65 becomes "4100"; eight values fill a 32-digit line.
                    mdata20 &= Hex(Param.Value And 255).PadLeft(2, "0"c)
                    mdata20 &= Hex((Param.Value And 65280) \ 256).PadLeft(2, "0"c)
                    If mdata20.Length = 32 Then
                        ' Full lines go out through SendLine at actualoffset, which grows by 16
                        ' per line, two bytes per value.
                        If Not SendLine(m_Serial, mdata20, actualoffset, restorebaudrate, selected_baud) Then
                            Return False
                        End If
                        RaiseEvent OnProgress(Param.Index() * 100 \ Me.PrintRows.Count & "%")
                        actualoffset += 16
                        mdata20 = ""
                        If mStop Then
                            If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                                m_Serial.SetBaudRate(selected_baud)
                            End If
                            Return False
                        End If
                    End If
                Next Param
                ' Fewer than eight leftover values are sent with the same retry rules as SendLine,
                ' plus an explicit 2000 ms timeout.
                If mdata20 <> "" Then
                    retry = 3
                    Do
                        switchingspeed = False
                        m_CommCMDSetMot = New CommCommandSetMot(m_Serial, False)
                        m_CommCMDSetMot.Address = actualoffset
                        m_CommCMDSetMot.Stream = mdata20
                        m_CommCMDSetMot.TimeOut = 2000
                        m_CommCMDSetMot.StartAndWaitTimeOut()
                        Select Case m_CommCMDSetMot.LastException.Number
                            Case 0

                            Case Else
                                If m_Serial.Port232.BaudRate <> selected_baud Then
                                    m_Serial.SetBaudRate(selected_baud)
                                    retry = 4
                                    switchingspeed = True
                                End If
                        End Select
                        retry -= 1
                        If m_CommCMDSetMot.LastException.Number = 0 AndAlso Not switchingspeed Then
                            Exit Do
                        End If
                    Loop While retry > 0
                    mException = New PrintVectorException(m_CommCMDSetMot.LastException.Number, "SETMOT")
                    If m_CommCMDSetMot.LastException.Number <> 0 Then
                        If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                            m_Serial.SetBaudRate(selected_baud)
                        End If
                        Return False
                    End If
                    ' Param is still the last row of the loop, so its index drives the final
                    ' progress figure.
                    RaiseEvent OnProgress(Param.Index() * 100 \ Me.PrintRows.Count & "%")

                End If
            Else
                ' byteaddr counts encoded bytes sent so far, while position counts characters of
                ' mData consumed; the two differ when the printer encoding uses several bytes per
                ' character.
                Dim position As Integer = 0
                Dim byteaddr As Integer = 0

                Dim tempstring As String
                Dim step1 As Integer

                Dim unicode As New UnicodeEncoding
                Dim ansicp As Encoding
                ' Reading PrinterObj creates the printer object when it is missing, so the printer
                ' encoding is used for the raw bytes.
                If Not PrinterObj Is Nothing Then
                    ansicp = mPrinterObj.Encoding
                Else
                    ansicp = System.Text.Encoding.Default
                End If

                Try
                    While position < mData.Length
                        If mStop Then
                            If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                                m_Serial.SetBaudRate(selected_baud)
                            End If
                            Return False
                        End If
                        ' Raw data goes out 16 characters at a time. Each encoded byte is followed
                        ' by a zero byte, and the address is twice the encoded bytes sent so far, so "AB"
                        ' at the start becomes "41004200" at address 0.
                        If (mData.Length - position) <= 16 Then
                            tempstring = mData.Substring(position)
                            step1 = mData.Length - position
                        Else
                            tempstring = mData.Substring(position, 16)
                            step1 = 16
                        End If
                        Dim bytedata() As Byte = unicode.GetBytes(tempstring)

                        Dim ansiBytes() As Byte = Encoding.Convert(unicode, ansicp, bytedata)
                        mdata20 = ""
                        For c As Integer = 0 To ansiBytes.Length - 1
                            Dim intdata As Byte = ansiBytes(c)
                            mdata20 &= Hex(intdata).PadLeft(2, "0"c) & ("00")
                        Next
                        If Not SendLine(m_Serial, mdata20, byteaddr * 2, restorebaudrate, selected_baud) Then
                            Return False
                        End If
                        byteaddr += ansiBytes.Length
                        position += step1
                        RaiseEvent OnProgress(position * 100 \ mData.Length() & "%")
                    End While

                Catch ex As Exception

                End Try
                ' Exceptions inside the raw loop are swallowed, so the end value is still sent
                ' after a failed chunk conversion.
                RaiseEvent OnProgress("100%")
                ' After raw data the end value 300 is written as "2C01" at twice the encoded data length.
                ' This is the same end row that a row-based format carries.
                mdata20 = "2C01"
                If Not SendLine(m_Serial, mdata20, byteaddr * 2, restorebaudrate, selected_baud) Then
                    Return False
                End If

            End If

            retry = 3
            Do
                switchingspeed = False
                ' Final set command with True and a 500 ms timeout, polled every 10 ms. On failure
                ' with the port off the selected rate, the code waits two seconds, switches the
                ' rate and resets the counter to three fresh attempts.
                m_CommCMDSetMot = New CommCommandSetMot(m_Serial, True)
                m_CommCMDSetMot.Start(500)
                While Not m_CommCMDSetMot.Done
                    System.Threading.Thread.Sleep(10)
                End While
                Select Case m_CommCMDSetMot.LastException.Number
                    Case 0

                    Case Else
                        If m_Serial.Port232.BaudRate <> selected_baud Then
                            System.Threading.Thread.Sleep(2000)
                            m_Serial.SetBaudRate(selected_baud)
                            retry = 4
                            switchingspeed = True
                        End If
                End Select
                retry -= 1
                If m_CommCMDSetMot.LastException.Number = 0 AndAlso Not switchingspeed Then
                    Exit Do
                End If
            Loop While retry > 0
            mException = New PrintVectorException(m_CommCMDSetMot.LastException.Number, "SETMOT")
            If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                m_Serial.SetBaudRate(selected_baud)
            End If
            ' The result of the final command alone decides the return value, after the baud rate
            ' has been restored when asked.
            Return m_CommCMDSetMot.LastException.Number = 0
        Else
            If restorebaudrate AndAlso m_Serial.Port232.BaudRate <> selected_baud Then
                m_Serial.SetBaudRate(selected_baud)
            End If
            Return False
        End If
    End Function
    ''' <summary>
    ''' Writes PrintFormat.xml in the startup folder as UTF-16 XML with a stylesheet reference, then
    ''' opens it. The report holds the customer, scale serial number, name, notes and number, one
    ''' Row element per print row with its value, preview and description, and a Preview section
    ''' with the whole output split into lines. Returns True when a row list exists.
    ''' </summary>
    Public Function Print() As Boolean
        Dim fp As New FileInfo(Application.StartupPath & "\PrintFormat.xml")
        Dim sw As StreamWriter
        Dim r As Boolean
        Dim t1 As String
        ' CRLF comes first, so a Windows line break is split once instead of producing an empty
        ' piece between CR and LF.
        Dim sp() As String = New [String]() {vbCrLf, vbCr, vbLf}
        Dim tempprinter As Printer
        Dim uEncoding As New UnicodeEncoding()
        If mPrinterObj Is Nothing Then
            tempprinter = New Printer(mPrinter)
        Else
            tempprinter = mPrinterObj
        End If
        Try
            ' An old report is deleted first; a failing delete is ignored, and the writer below
            ' overwrites the file anyway.
            fp.Delete()
        Catch ex As Exception

        End Try
        sw = New StreamWriter(fp.FullName, False, uEncoding)
        Try
            sw.WriteLine("<?xml version='1.0' encoding='utf-16'?>")
            ' A stylesheet in the Customization subfolder takes precedence over one next to the
            ' report.
            If File.Exists(Application.StartupPath & "\Customization\PrintFormat.xsl") Then
                sw.WriteLine("<?xml-stylesheet type='text/xsl' href='Customization\PrintFormat.xsl'?>")
            Else
                sw.WriteLine("<?xml-stylesheet type='text/xsl' href='PrintFormat.xsl'?>")
            End If
            sw.WriteLine("<Vectors>")
            sw.WriteLine("<Vector>")
            ' The customer is looked up from the scale's IDCST through the shared data manager.
            Dim c As Customer = New Customers(DataManager.getSingletonDataManager).SeekItem(Me.m_Scale.IDCST)
            ' Escaping order matters: & is replaced first, so the entities added afterwards are
            ' not escaped again. Double quotes become apostrophes, and parentheses become numeric
            ' character references.
            sw.WriteLine("<Customer>" & c.Name.Replace("&", "&amp;").Replace("""", "'").Replace("<", "&lt;").Replace(">", "&gt;").Replace("(", "&#x28;").Replace(")", "&#x29;") & "</Customer>")
            sw.WriteLine("<Scale>" & Me.m_Scale.SN.ToString & "</Scale>")
            sw.WriteLine("<Name>" & Me.m_Name.Replace("&", "&amp;").Replace("""", "'").Replace("<", "&lt;").Replace(">", "&gt;").Replace("(", "&#x28;").Replace(")", "&#x29;") & "</Name>")

            sw.WriteLine("<Notes>")
            For Each t As String In Me.m_Notes.Split(sp, StringSplitOptions.None)
                sw.WriteLine("<Note><Value>" & t.Replace("&", "&amp;").Replace("""", "'").Replace("<", "&lt;").Replace(">", "&gt;").Replace("(", "&#x28;").Replace(")", "&#x29;") & "</Value></Note>")
            Next
            sw.WriteLine("</Notes>")
            sw.WriteLine("<Number>" & Me.m_Number & "</Number>")

            Dim print_preview As String = ""
            sw.WriteLine("<Rows>")
            If Not Me.PrintRows Is Nothing Then
                Dim tempintvalue As Integer = 0
                Dim tempbytemode As Integer = 0
                Dim tr As PrintRow
                For Each tr In m_PrintRows
                    Dim str1 As String
                    Dim str2 As String
                    sw.WriteLine("<Row>")
                    sw.WriteLine("<Index>" & tr.Index() & "</Index>")
                    Dim pb1 As Integer = Me.m_Scale.PrintBlocksStart()
                    Dim pb2 As Integer = Me.m_Scale.ParameterPrintBlocksStart()
                    Dim fcv1 As Integer
                    Dim fcv2 As Integer = 0
                    ' Values below ParameterPrintBlocksStart, or all values when it is 0, are
                    ' shown as the plain number; higher values are unpacked into "block;param".
                    If pb2 = 0 OrElse tr.Value < pb2 Then
                        str1 = tr.Value.ToString()
                        fcv1 = tr.Value
                    Else
                        ' Same unpacking as AddBlock. With ParameterPrintBlocksStart 400, 35845
                        ' gives fcv2 = 5 and fcv1 = (35840 \ 256) - 128 + 400 = 412, shown as
                        ' "412;5".
                        fcv1 = tr.Value
                        fcv2 = fcv1 Mod 256
                        fcv1 -= fcv2
                        fcv1 \= 256
                        fcv1 -= 128
                        fcv1 += pb2
                        str1 = fcv1.ToString & ";" & fcv2.ToString
                    End If
                    sw.WriteLine("<Value>" & str1 & "</Value>")

                    str2 = ""
                    Dim term_offset As Integer = 0
                    ' Simple print blocks, from PrintBlocksStart up to but not including
                    ' ParameterPrintBlocksStart, show the preview of the macro with the same ID
                    ' and add its terminators. Without a matching macro, the preview stays empty.
                    If pb1 > 0 AndAlso fcv1 >= pb1 Then
                        If pb2 = 0 OrElse fcv1 < pb2 Then
                            For Each m As Macro In Me.m_Scale.Macros
                                If m.ID = fcv1 Then
                                    str2 = m.Preview
                                    term_offset += m.Terminators
                                    GoTo cont
                                End If
                            Next
                            GoTo cont
                        End If
                    End If
                    ' Parameter blocks need both starts to be positive. A macro's fixed preview
                    ' wins; otherwise its parameter previews are tried in order, numeric ones by
                    ' exact parameter and the others by matching the parameter's digits against
                    ' their expression.
                    If pb1 > 0 AndAlso fcv1 >= pb1 AndAlso pb2 > 0 AndAlso fcv1 >= pb2 Then
                        For Each m As Macro In Me.m_Scale.Macros
                            If m.ID = fcv1 Then
                                If m.Preview <> "" Then
                                    str2 = m.Preview
                                ElseIf Not m.ParamePreview Is Nothing Then
                                    For i2 As Integer = 0 To m.ParamePreview.Count - 1
                                        If m.ParamePreview(i2).Numeric Then
                                            If m.ParamePreview(i2).Parameter <> fcv2 Then
                                                Continue For
                                            End If
                                            str2 = m.ParamePreview(i2).Preview
                                            term_offset += m.Terminators
                                            GoTo cont
                                        End If
                                        ' The expression is anchored at both ends, so an
                                        ' expression "1[0-9]" would match parameters 10 to 19 but
                                        ' not 110.
                                        Dim r1 As New Regex("^" & m.ParamePreview(i2).Expressions & "$")
                                        Dim temps As String = fcv2.ToString
                                        If r1.Match(temps).Success Then
                                            str2 = m.ParamePreview(i2).Preview
                                            term_offset += m.Terminators
                                            GoTo cont
                                        End If

                                    Next
                                    GoTo cont
                                End If

                            End If
                        Next
                        GoTo cont
                    End If
                    ' Ordinary characters from 32 to 255 are shown through the printer's
                    ' ViewString.
                    If fcv1 > 31 AndAlso fcv1 < 256 Then
                        Dim ansicp As Encoding = tempprinter.Encoding
                        str2 = tempprinter.ViewString(ChrW(tr.Value))
                        ' For multi-byte encodings, a value above 127 that shows as "?" is held as
                        ' a lead byte with an empty preview, and the next row is combined with it.
                        ' For example, lead 130 followed by 160 gives 130 * 256 + 160 = 33440,
                        ' which is then shown as one character.
                        If Not ansicp.IsSingleByte Then
                            If tempbytemode > 0 Then
                                tempintvalue = (tempintvalue * 256) + tr.Value
                                tempbytemode = 0
                                str2 = tempprinter.ViewString(ChrW(tempintvalue))
                            ElseIf tr.Value > 127 AndAlso str2 = "?" Then
                                tempbytemode = 1
                                tempintvalue = tr.Value
                                str2 = ""
                            End If
                        End If
                    End If
    cont:
                    ' Rows with value 13 or 10 add a real line break to the running preview. Macro
                    ' previews may contain the literal text "\x0D" or "\x0A", which is turned into
                    ' CR or LF.
                    If fcv1 = 13 Then
                        print_preview &= vbCr

                    ElseIf fcv1 = 10 Then
                        print_preview &= vbLf
                    Else
                        Dim tempstr As String = str2.Replace("\x0D", vbCr)
                        tempstr = tempstr.Replace("\x0A", vbLf)
                        print_preview &= tempstr
                        ' One LF is appended for each terminator counted for the macro, and the
                        ' row's own preview is marked with " + T".
                        For add_term As Integer = 0 To term_offset - 1
                            print_preview &= vbLf
                        Next
                    End If
                    If term_offset > 0 Then
                        str2 &= " + T"
                    End If
                    ' Unlike names and descriptions, preview texts also turn spaces into &#xa0;,
                    ' the no-break space.
                    str2 = str2.Replace("&", "&amp;").Replace("""", "'").Replace("<", "&lt;").Replace(">", "&gt;").Replace("(", "&#x28;").Replace(")", "&#x29;").Replace(" ", "&#xa0;")
                    sw.WriteLine("<Preview>" & str2 & "</Preview>")
                    Dim desc As String = tr.PrintDescription(m_Scale).Replace("&", "&amp;").Replace("""", "'").Replace("<", "&lt;").Replace(">", "&gt;").Replace("(", "&#x28;").Replace(")", "&#x29;")
                    sw.WriteLine("<Description>" & desc & "</Description>")
                    sw.WriteLine("</Row>")
                Next
                tr = Nothing
                r = True
            Else
                r = False
            End If
            sw.WriteLine("</Rows>")
            sw.WriteLine("<Preview>")
            ' The accumulated output is split on CRLF, CR or LF, giving one Row element per
            ' printed line, empty lines included.
            For Each t As String In print_preview.Split(sp, StringSplitOptions.None)
                sw.WriteLine("<Row><Value>" & t.Replace("&", "&amp;").Replace("""", "'").Replace("<", "&lt;").Replace(">", "&gt;").Replace("(", "&#x28;").Replace(")", "&#x29;").Replace(" ", "&#xa0;") & "</Value></Row>")
            Next
            sw.WriteLine("</Preview>")

            sw.WriteLine("</Vector>")
            sw.WriteLine("</Vectors>")
        Finally
            sw.Close()
        End Try

        ' The report opens in the program associated with .xml files (Mono's shell execute runs no document).
        Process.Start(FMain.FindFileAssociation("xml"), """" & Path.Combine(Application.StartupPath, "PrintFormat.xml") & """")

        Return r
    End Function

    Public Overrides ReadOnly Property CanAdd() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanSave() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Starts with an empty row list and an empty exception object, so PrintRows, Clear and
    ''' LastException work before any load.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_PrintRows = New PrintRows()
        mException = New PrintVectorException
    End Sub
    Public ReadOnly Property LastException() As PrintVectorException
        Get
            Return mException
        End Get
    End Property
    ''' <summary>
    ''' Tree node showing the name, with the same image index as the list entry; Tag holds this
    ''' object.
    ''' </summary>
    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim Nd As New TreeNode(m_Name)
            Nd.Tag = Me
            Nd.ImageIndex = 5
            Nd.SelectedImageIndex = 5
            Return Nd
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the string one character at a time through AscW and ChrW. Each character maps to
    ''' itself, so the result equals the input.
    ''' </summary>
    Public Function ConvToAsciiW(ByVal strinput As String) As String
        Dim counter As Integer
        Dim tstring As String = ""
        For counter = 1 To Len(strinput)
            tstring &= ChrW(AscW(Mid(strinput, counter, 1)))
        Next
        ConvToAsciiW = tstring
    End Function
    ''' <summary>
    ''' Overwrites the file with the text in UTF-16 little-endian, preceded by a byte order mark.
    ''' </summary>
    Public Sub WriteFile(ByVal Path_File As String, ByVal data As String)
        Dim uEncoding As New UnicodeEncoding()
        Dim sw As StreamWriter

        sw = New StreamWriter(Path_File, False, uEncoding)
        sw.Write(data)
        sw.Close()

    End Sub
    ''' <summary>
    ''' Reads a file byte by byte and maps each byte to the character with the same code, so byte
    ''' 233 becomes U+00E9. Any error is swallowed, and whatever was read until then is returned;
    ''' the result is an empty string if the file cannot be opened.
    ''' </summary>
    Public Function ReadFile(ByVal Path_File As String) As String
        Dim tstring As String = ""
        Try
            Dim FStream As New FileStream(Path_File, System.IO.FileMode.Open) 'apre lo stream
            Dim btr As New BinaryReader(FStream) 'inizializza il lettore binario

            For myrow As Integer = 1 To CInt(FStream.Length()) 'legge le righe
                tstring &= ChrW((btr.ReadByte()))
            Next
            btr.Close()
            FStream.Close()
            btr = Nothing
            FStream = Nothing
        Catch ex As Exception
        End Try
        Return tstring
    End Function


    ''' <summary>
    ''' Only sets the flag. Read, Write and the block loops in ReadEx and WriteEx check it between
    ''' rows, chunks or lines.
    ''' </summary>
    Public Sub StopWorking()
        mStop = True
    End Sub

    Public Overrides ReadOnly Property VName() As String
        Get
            Return Name
        End Get
    End Property
    ''' <summary>
    ''' Checks a number list such as "1-3,5" and, when it is valid, returns the numbers in nformats
    ''' in ascending order. Items are split on commas and must each be a number or an ascending
    ''' range. Zero, a reversed range, a malformed item (spaces or an empty string included) or a
    ''' number listed twice gives False, and nformats is then left as it was. "5,1-2" gives {1, 2,
    ''' 5}, while "1-3,2" fails because 2 is counted twice.
    ''' </summary>
    Public Shared Function CheckNumFormats(ByVal intervals_text As String, ByRef nformats() As Integer) As Boolean
        Dim r As Boolean = True
        Dim reg As New Regex("^(?<start>\d+)(\-(?<end>\d+))?$")
        Dim intervals() As String = intervals_text.Split(","c)
        Dim nmatch As Match
        Dim arrcontrol() As Integer = Nothing
        For Each t As String In intervals
            If Not r Then Exit For
            nmatch = reg.Match(t)
            If Not nmatch.Success Then
                r = False
                Exit For
            End If
            Dim num1 As Integer = CInt(nmatch.Groups("start").Value)
            Dim num2 As Integer = num1

            Dim numx As String = nmatch.Groups("end").Value
            If numx <> "" Then num2 = CInt(numx)
            If num2 >= num1 Then
                For i As Integer = num1 To num2
                    If i > 0 Then
                        ' arrcontrol counts how often each number appears. It is indexed by the
                        ' number itself and grown as needed, and index 0 is never used.
                        If Not arrcontrol Is Nothing AndAlso arrcontrol.Length > i Then
                            arrcontrol(i) += 1
                        Else
                            ReDim Preserve arrcontrol(i)
                            arrcontrol(i) = 1
                        End If
                        If arrcontrol(i) > 1 Then
                            r = False
                            Exit For
                        End If
                    Else
                        r = False
                        Exit For
                    End If
                Next
            Else
                r = False
            End If

        Next
        ' Numbers with a count of exactly 1 are copied out in index order, which sorts them.
        If r Then
            nformats = Nothing
            Dim count As Integer = 0
            For i As Integer = 1 To arrcontrol.Length - 1
                If arrcontrol(i) = 1 Then
                    ReDim Preserve nformats(count)
                    nformats(count) = i
                    count += 1
                End If
            Next

        End If
        Return r
    End Function
    ''' <summary>
    ''' Returns the content's line ending as a string. For rows, the last CR or LF wins, and an LF
    ''' right after a CR counts as CRLF, so rows 65, 13, 10 give vbCrLf. For raw data only the first
    ''' CR decides: CRLF when an LF follows it directly, otherwise CR. With no CR, any LF gives
    ''' vbLf. Empty content gives an empty string.
    ''' </summary>
    Public Function WhichTerminator() As String
        Dim term As String = ""
        If Not mRaw Then
            If Not m_PrintRows Is Nothing AndAlso m_PrintRows.Count > 0 Then
                For i As Integer = 0 To m_PrintRows.Count - 1
                    If m_PrintRows(i).Value = 13 Then
                        term = vbCr
                    ElseIf m_PrintRows(i).Value = 10 Then
                        If i > 0 AndAlso m_PrintRows(i - 1).Value = 13 Then
                            term = vbCrLf
                        Else
                            term = vbLf
                        End If
                    End If
                Next
            End If
        Else
            If mData <> "" Then
                Dim crpos As Integer
                Dim lfpos As Integer
                crpos = mData.IndexOf(vbCr)
                lfpos = mData.IndexOf(vbLf)
                If crpos >= 0 Then
                    If lfpos = crpos + 1 Then
                        term = vbCrLf
                    Else
                        term = vbCr
                    End If
                ElseIf lfpos >= 0 Then
                    term = vbLf
                End If
            End If
        End If
        Return term
    End Function
    ''' <summary>
    ''' Classifies the line endings across the whole content. Rows are turned back into text and raw
    ''' formats use mData. A CR followed by LF counts as CRLF and skips that LF; a lone CR or LF
    ''' counts as itself. Exactly one kind present gives that type, and none or a mix gives NONE, so
    ''' "a\r\nb\n" gives NONE.
    ''' </summary>
    Public Function WhichTerminatorType() As TERMINATOR_TYPE
        Dim term As String = ""

        Dim ret As TERMINATOR_TYPE = TERMINATOR_TYPE.NONE
        Dim i As Integer
        Dim cr As Boolean = False
        Dim lf As Boolean = False
        Dim crlf As Boolean = False
        If Not mRaw Then
            For Each t As PrintRow In Me.PrintRows
                ' Row values below 256 become their characters so that CR and LF can be found;
                ' higher values are written as escapes and cannot match.
                If t.Value() < 256 Then
                    term &= ChrW(t.Value)
                Else
                    term &= "@[" & t.Value.ToString() & "]"
                End If
            Next
        Else
            term = mData
        End If
        For i = 0 To term.Length - 1
            Dim cc As String = term.Substring(i, 1)
            If cc = vbCr Then
                If i < term.Length - 1 Then
                    If term.Substring(i + 1, 1) = vbLf Then
                        crlf = True
                        i += 1
                    Else
                        cr = True

                    End If
                Else

                    cr = True
                End If
            ElseIf cc = vbLf Then
                lf = True
            End If

        Next

        If cr AndAlso Not lf AndAlso Not crlf Then
            ret = TERMINATOR_TYPE.CR
        ElseIf lf AndAlso Not cr AndAlso Not crlf Then
            ret = TERMINATOR_TYPE.LF
        ElseIf crlf AndAlso Not cr AndAlso Not lf Then
            ret = TERMINATOR_TYPE.CRLF
        ElseIf cr OrElse lf OrElse crlf Then
            ret = TERMINATOR_TYPE.NONE
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Maps a type to the text stored in VEC_TERM; MIXED and NONE both map to "NONE".
    ''' </summary>
    Public Shared Function GetTerminatorStringFromType(ByVal termtype As TERMINATOR_TYPE) As String
        If termtype = TERMINATOR_TYPE.CR Then
            Return "CR"
        ElseIf termtype = TERMINATOR_TYPE.LF Then
            Return "LF"
        ElseIf termtype = TERMINATOR_TYPE.CRLF Then
            Return "CRLF"
        ElseIf termtype = TERMINATOR_TYPE.MIXED Then
            Return "NONE"
        End If
        Return "NONE"
    End Function
    ''' <summary>
    ''' Maps a terminator name to escape text, ignoring case: "crlf" gives "@[13]@[10]". Unknown
    ''' names give an empty string.
    ''' </summary>
    Public Shared Function GetMacroTermFromTerminatorString(ByVal term As String) As String
        Select Case term.ToUpper(CultureInfo.InvariantCulture)
            Case "CR"
                Return "@[13]"
            Case "LF"
                Return "@[10]"
            Case "CRLF"
                Return "@[13]@[10]"
            Case "NONE"
                Return ""
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Maps a terminator name to the actual characters, ignoring case; unknown names and "NONE"
    ''' give an empty string.
    ''' </summary>
    Public Shared Function GetTermFromTerminatorString(ByVal term As String) As String
        Select Case term.ToUpper(CultureInfo.InvariantCulture)
            Case "CR"
                Return vbCr
            Case "LF"
                Return vbLf
            Case "CRLF"
                Return vbCrLf
            Case "NONE"
                Return ""
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Keeps exactly CR, LF, CRLF, MIXED or NONE, compared case-sensitively; anything else, "cr"
    ''' included, becomes "NONE".
    ''' </summary>
    Public Shared Function CheckTerminatorString(ByVal term_to_check As String) As String
        If term_to_check <> "CR" AndAlso term_to_check <> "LF" AndAlso term_to_check <> "CRLF" AndAlso term_to_check <> "MIXED" AndAlso term_to_check <> "NONE" Then
            Return "NONE"
        Else
            Return term_to_check
        End If
    End Function
    ''' <summary>
    ''' Reads this ID's VEC_DATA blob and decodes it with the printer encoding, or with
    ''' Encoding.Default when there is no printer object. Exactly DataSize bytes are requested, so
    ''' DataSize must match what Save stored. Returns an empty string when DataSize is 0 or on any
    ''' error, which is shown only in supervisor mode; an open reader is closed in the Finally
    ''' block.
    ''' </summary>
    Public Function LoadData(Optional ByVal dm As DataManager = Nothing) As String
        Dim r As String = ""
        If mDataSize > 0 Then
            Dim data As DataManager
            If dm Is Nothing Then
                data = DataManager.getSingletonDataManager
            Else
                data = dm
            End If
            Dim rd As OleDbDataReader = Nothing
            ' The buffer is sized from DataSize before the query, so a shorter blob leaves the
            ' remaining bytes at zero.
            Dim bytes() As Byte = New Byte(mDataSize - 1) {}
            Dim dataCommand As OleDbCommand
            Try
                dataCommand = New OleDbCommand("SELECT VEC_DATA FROM VECTORS WHERE ID = " & m_ID.ToString, data.Connection())
                ' SequentialAccess streams the blob column instead of buffering the whole row.
                rd = dataCommand.ExecuteReader(CommandBehavior.SequentialAccess)
                rd.Read()
                rd.GetBytes(0, 0, bytes, 0, mDataSize)
                Dim textEncoding As Encoding
                If mPrinterObj IsNot Nothing Then
                    textEncoding = mPrinterObj.Encoding
                Else
                    textEncoding = Encoding.Default
                End If
                Dim unicode As New UnicodeEncoding()
                Dim unicodeBytes() As Byte = Encoding.Convert(textEncoding, unicode, bytes)
                r = unicode.GetString(unicodeBytes)
            Catch ex As Exception
                If MMain.Mode = MMain.ModeFunction.Supervisor Then
                    MessageBox.Show(ex.Message, "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Finally
                If Not rd Is Nothing AndAlso rd.IsClosed = False Then
                    rd.Close()
                End If
            End Try
        End If
        Return r
    End Function
    ''' <summary>
    ''' Fills the object from its VECTORS row, found by ID, and then loads the data blob unless
    ''' skip_data is set. ID 0 returns at once. NULL columns fall back to defaults: empty strings,
    ''' Raw False and DataSize 0.
    ''' </summary>
    Public Sub Load(Optional ByVal dm As DataManager = Nothing, Optional ByVal skip_data As Boolean = False)
        If Me.ID = 0 Then Exit Sub
        Dim rs As OleDbDataReader
        Dim dta As DataManager
        If dm Is Nothing Then
            dta = DataManager.getSingletonDataManager
        Else
            dta = dm
        End If
        ' When no row matches, every field keeps its value, but the blob is still loaded unless
        ' skip_data is set.
        rs = dta.ExecuteQuery("SELECT * From VECTORS WHERE ID  = " & Me.ID)
        If rs.Read Then
            Dim tpr As String = ""
            Dim tpn As String = ""
            Dim ttr As String = ""
            Dim tso As String = ""
            Dim traw As Boolean = False
            Dim tds As Integer = 0
            If Not IsDBNull(rs.Item("PRINTER")) Then
                tpr = rs.Item("PRINTER")
            End If
            If Not IsDBNull(rs.Item("VEC_NUMBERS")) Then
                tpn = rs.Item("VEC_NUMBERS")
            End If
            If Not IsDBNull(rs.Item("VEC_TERM")) Then
                ttr = rs.Item("VEC_TERM")
                ' Stored terminator text outside the known names becomes "NONE".
                ttr = CheckTerminatorString(ttr)
            Else
                ' A missing VEC_TERM is derived by WhichTerminatorType. It runs before the new Raw
                ' and Data are assigned below, so it inspects the state the object already had.
                ttr = GetTerminatorStringFromType(WhichTerminatorType())
            End If
            If Not IsDBNull(rs.Item("VEC_OPTIONS")) Then
                tso = rs.Item("VEC_OPTIONS")
            End If
            If Not IsDBNull(rs.Item("VEC_RAW")) Then
                traw = rs.Item("VEC_RAW")
            End If
            If Not IsDBNull(rs.Item("VEC_DATASIZE")) Then
                tds = rs.Item("VEC_DATASIZE")
            End If

            ' CText.FromUnicode reverses the ToUnicode that Save applies to name and notes.
            m_Name = CText.FromUnicode(rs.Item("VEC_NAME").ToString)
            m_Notes = CText.FromUnicode(rs.Item("VEC_NOTES").ToString)
            m_Number = rs.Item("VEC_NUMBER")
            mPrinter = tpr
            ' A printer object is created only for a non-empty name; otherwise any existing object
            ' stays.
            If mPrinter <> "" Then
                mPrinterObj = New Printer(mPrinter)
            End If

            m_Intervals = tpn
            mTerm = ttr
            mOptions = tso
            mRaw = traw
            mDataSize = tds
        End If
        rs.Close()
        ' With skip_data, mData keeps its previous text while DataSize comes from the row just
        ' read.
        If Not skip_data Then
            mData = LoadData(dm)
        End If
    End Sub
    ''' <summary>
    ''' Replaces the content from text without touching the database rows. Non-raw formats import
    ''' the text into rows through a temporary Data.txt, with save False. Raw formats store it in
    ''' mData after a pass through the printer encoding, with DataSize set to the encoded byte
    ''' count.
    ''' </summary>
    Public Sub SetRows(ByVal txt As String)
        ' Only the in-memory list is emptied, since Import appends to it.
        Clear()
        If mRaw = False Then
            Dim tempfile As String = Application.StartupPath & "\Data.txt"
            Dim exp As New FileInfo(tempfile)
            Try
                exp.Delete()
            Catch ex As Exception

            End Try
            exp = Nothing
            WriteFile(tempfile, txt)
            Import(tempfile, False)
        Else
            Dim unicode As New UnicodeEncoding
            Dim ansicp As Encoding
            If Not mPrinterObj Is Nothing Then
                ansicp = mPrinterObj.Encoding
            Else
                ansicp = System.Text.Encoding.Default
            End If
            Dim unicodeBytes() As Byte = unicode.GetBytes(txt)
            Dim ansiBytes() As Byte = Encoding.Convert(unicode, ansicp, unicodeBytes)
            mData = ansicp.GetString(ansiBytes)
            mDataSize = ansiBytes.Length
        End If
    End Sub
    ''' <summary>
    ''' Swaps the line ending in mData from the current Term to newterm and reparses the rows from
    ''' the result; for example, Term "CR" and newterm "CRLF" turn every CR into CRLF. Term itself
    ''' is not changed. Nothing happens when Term is NONE, in any letter case.
    ''' </summary>
    Public Sub ReplaceTerm(ByVal newterm As String)
        If Me.Term.ToUpper(CultureInfo.InvariantCulture) <> "NONE" Then
            Dim term1 As String = GetTermFromTerminatorString(Term)
            Dim term2 As String = GetTermFromTerminatorString(newterm)
            Data = Data.Replace(term1, term2)
            ' Convert runs with its defaults, so escape rows get their Index offset by 512 and
            ' characters are recoded through the printer.
            m_PrintRows = Convert(Data)
        End If

    End Sub
End Class
