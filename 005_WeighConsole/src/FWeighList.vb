' Reads the weigh list stored in a scale's EEPROM over a CommPort, shows each record as a grid row
' with total rows between groups, and exports the grid to CSV or Excel. A read starts on a tick of
' tmrRead, from the Get button or from Load when auto-read is on. The tick pauses weigh requests,
' checks the EEPROM, raises the baud rate and calls ReadListRecord for each record. ReadListRecord
' parses the record text, keeps a CRecordList copy and calls ManageTotal when a record closes a
' group. The Close button, EnableButtons and FormClosing share mCancelEnabled, mCancel, mReceived
' and mAsked to handle cancelling and unsaved data.
Option Explicit On

Imports System.Threading
Imports Microsoft.Office.Interop
Imports System.Text
Imports Dallaza
Imports Dallaza.Dictionary
Imports Dallaza.Communication
Imports System.Text.RegularExpressions

Public Class FWeighList
    Inherits System.Windows.Forms.Form

    Private mDictionary As Dallaza.Dictionary.Dictionary
    Private mPort As CommPort
    Private mWManager As WeighManagement
    ''' <summary>
    ''' True while a list read runs; the Close button then acts as Cancel, and FormClosing refuses
    ''' to close the form.
    ''' </summary>
    Private mCancelEnabled As Boolean
    ''' <summary>
    ''' Set by the Close button during a read; the read loop checks it before each record and stops.
    ''' </summary>
    Private mCancel As Boolean
    ''' <summary>
    ''' Set after a read attempt and cleared only by a completed CSV or Excel save; while set,
    ''' closing asks for confirmation.
    ''' </summary>
    Private mReceived As Boolean
    Private mAutoRead As Boolean
    ''' <summary>
    ''' Set when the Close button has already asked about unsaved records, so FormClosing does not
    ''' ask a second time.
    ''' </summary>
    Private mAsked As Boolean
    ''' <summary>
    ''' Load sets these two as a pair from how the current culture formats 1.5; incoming weights
    ''' have mFromDecsep swapped for mDecsep.
    ''' </summary>
    Private mFromDecsep As String
    Private mDecsep As String
    ''' <summary>
    ''' Parsed records in read order, created on first use by ReadListRecord; ManageTotal sums net
    ''' weights from this list, not from the grid.
    ''' </summary>
    Private mWeighListRecord As List(Of CRecordList)

    ''' <summary>
    ''' One parsed record. Gross, Tare and Net keep the raw "value unit" text; Gross and Tare are
    ''' "0" when the record has only one weight.
    ''' </summary>
    Private Class CRecordList
        Public Scale As String
        Public DateTime As String
        Public Gross As String
        Public Tare As String
        Public Net As String
        Public ClosingRecord As Boolean
    End Class

    Private Const DTXT_WC_NO_LIST_RECORDS As String = "The list is empty"
    Private Const DTXT_WC_NOT_ALLOWED_COMMAND As String = "List reading not allowed"
    Private Const DTXT_WC_LIST_NOT_AVAILABLE As String = "The list is not available in the connected scale"
    Private Const DTXT_WC_NO_EEPROM As String = "List EEPROM not connected"
    Private Const DTXT_WC_EEPROM_READ_ERROR As String = "List EEPROM reading error"
    Private Const DTXT_WC_EEPROM_ERROR As String = "List EEPROM generic error"
    Private Const DTXT_WC_LW_RECERR As String = "Error while reading record {0}"
    Private Const DTXT_WC_ASK_DELETE_LIST As String = "Delete the list weigh in the instrument?"
    Private Const DTXT_WC_LIST_DELETED As String = "List deleted succesfully"
    Private Const DTXT_WC_LIST_DELETE_FAILED As String = "Delete list error"
    Private Const DTXT_WC_DELETE_ERROR As String = "The file {0} already exists and cannot be replaced." & vbCrLf & _
                                                   "Check that it is not in read only mode and that it is not open by another application"
    Private Const DTXT_WC_WEIGHS As String = "Weighs"
    Private Const DTXT_WC_NO_EXCEL As String = "Unable to export with Excel format." & vbCrLf & _
                                               "Install Microsoft Excel."
    Private Const DTXT_WC_UNKNOWN_FILETYPE As String = "Unknown file type"
    Private Const DTXT_WC_DATETIME As String = "DATE TIME"
    Private Const DTXT_WC_TOTAL As String = "TOTAL"
    Private Const DTXT_WC_WEIGH_LIST As String = "Weigh List"
    Private Const DTXT_WC_CLOSE As String = "Close"
    Private Const DTXT_WC_GETLIST As String = "Get List"
    Private Const DTXT_WC_DELLIST As String = "Delete List"
    Private Const DTXT_WC_SAVELIST As String = "Save List"
    Private Const DTXT_WC_SCALE As String = "SCALE"
    Private Const DTXT_WC_CANCEL As String = "Cancel"
    Private Const DTXT_REMAINING_TIME As String = "Remaining time:"
    Private Const DTXT_WC_ASK_SAVE As String = "Records received but not saved. Close without saving?"

    ''' <summary>
    ''' Only stores the dependencies; the decimal separators are set later in Load, which must run
    ''' before any read.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Sub New(ByVal dict As Dallaza.Dictionary.Dictionary, ByVal port As CommPort, ByVal wm As WeighManagement, ByVal autoread As Boolean)
        MyBase.New

        'This call is required by the Win Form Designer.
        InitializeComponent()

        mDictionary = dict
        mPort = port
        mWManager = wm
        mAutoRead = autoread
    End Sub

    ''' <summary>
    ''' Builds the workbook through Excel COM automation: a single renamed sheet, bold headings in
    ''' row 1, one grid row per sheet row from row 2, and number formats applied afterwards. Any
    ''' exception shows the "no Excel" message; the workbook and Excel are always closed and
    ''' released.
    ''' </summary>
    Private Sub SaveExcel(ByVal filename As String)
        Dim ex As Excel.Application = Nothing
        Dim wb As Excel.Workbook = Nothing
        Dim ws As Excel.Worksheet = Nothing
        Dim miss As Object
        Dim filterspec As String = ""
        Dim lista As String()
        Dim i As Integer

        Try
            ex = New Excel.ApplicationClass
            'Apre nuovo workbook
            miss = System.Reflection.Missing.Value
            wb = ex.Workbooks.Add(miss)
            'Elimina i worksheet più di uno
            Dim nws As Integer = wb.Worksheets.Count
            ' Deleting the first sheet nws - 1 times leaves exactly one sheet, e.g. three sheets
            ' lose two.
            For i = 1 To nws - 1
                ws = wb.Worksheets(1)
                ws.Delete()
            Next
            'Rinonima il worksheet
            Dim wsname As String = mDictionary.GetText("TXT_WC_WEIGHS", DTXT_WC_WEIGHS)
            ws = wb.Worksheets(1)
            ws.Name = wsname
            'Ottiene le intestazioni
            lista = GetHeadings(False)
            'Intestazioni prima riga
            For i = 0 To lista.Length - 1
                ' Header cells follow the grid columns, so the sheet has the same column order as
                ' the grid.
                ws.Cells(1, i + 1).Font.Bold = True
                ws.Cells(1, i + 1) = lista(i)
            Next
            'Tutti gli altri array
            Dim row As Integer = 2
            Dim rec As Integer
            Dim ndec As Integer = -1
            Dim weight_format As String = "#"
            Dim exist_datesec As Boolean = False
            For rec = 0 To dgwWeighList.Rows.Count - 1
                lista = GetRowValues(rec, False)
                'Inserisce nelle colonne
                For i = 0 To lista.Length - 1
                    'Individua le decimali dei pesi
                    If i = 3 AndAlso ndec < 0 Then
                        ' Only the first data row decides the weight decimals, because ndec stops
                        ' being negative after it. For example "12.50" with mDecsep "." gives px =
                        ' 2 and ndec = 5 - 2 - 1 = 2. No separator, or one at position 0, gives
                        ' ndec = 0, and then no number format is applied.
                        Dim px As Integer = lista(i).IndexOf(mDecsep)
                        If px > 0 Then
                            ndec = lista(i).Length - px - 1
                        Else
                            ndec = 0
                        End If
                        If ndec > 0 Then
                            ' Example: 2 decimals give the format "0.00".
                            weight_format = "0."
                            For j As Integer = 0 To ndec - 1
                                weight_format += "0"
                            Next
                        End If
                        'Rimuove secondi se non in tutte le date
                    ElseIf i = 2 Then
                        Dim re As Regex
                        ' Matches "dd/dd/yy[yy] hh:mm" with an optional ":ss" group; one row with
                        ' seconds is enough to give column C a format that shows seconds.
                        Dim strRegularExpression As String = "^\d{2}/\d{2}/\d{2,4}\s+\d{2}:\d{2}(?<sec>:\d{2})?$"
                        re = New Regex(strRegularExpression)
                        Dim strTestString As String = lista(i)
                        Dim mtc As Match = re.Match(strTestString)
                        If mtc.Success = True Then
                            If mtc.Groups("sec").Value <> "" Then
                                exist_datesec = True
                            End If
                        End If

                    End If
                    Dim val As String = lista(i)
                    'Sostituisce il separatore decimale
                    If i >= 3 AndAlso i <= 5 Then
                        ' Columns 3 to 5 are the weight columns; their "." is turned into ","
                        ' before writing, whatever mDecsep is.
                        val = val.Replace(".", ",")
                    End If
                    ws.Cells(row, i + 1) = val
                Next
                'Prossima riga
                row += 1
            Next
            If ndec > 0 Then
                ws.Range("D2").EntireColumn.NumberFormat = weight_format
                ' lista now holds the last row, whose length equals the column count; more than
                ' six columns means the gross/tare/net layout, so E and F get the weight format
                ' too.
                If lista.Length > 6 Then
                    ws.Range("E2").EntireColumn.NumberFormat = weight_format
                    ws.Range("F2").EntireColumn.NumberFormat = weight_format
                End If
            End If
            If exist_datesec = True Then
                ws.Range("C2").EntireColumn.NumberFormat = "dd/mm/yyyy hh:mm:ss"
            End If
            ws.UsedRange.EntireColumn.AutoFit()
            ' Saved in the classic binary workbook format, which matches the .xls extension that
            ' btnSave_Click accepts.
            ws.SaveAs(filename, Excel.XlFileFormat.xlWorkbookNormal)
            mReceived = False
        Catch ex1 As Exception
            '***** ERRORE ***** 
            MessageBox.Show(mDictionary.GetText("TXT_WC_NO_EXCEL", DTXT_WC_NO_EXCEL), Dallaza.Product.WCName, _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If Not wb Is Nothing Then
                ' Passing Missing closes without a further save prompt. The Excel process is quit
                ' before the COM references are released.
                wb.Close(miss, miss, miss)
            End If
            If Not ex Is Nothing Then
                ex.Quit()
            End If

            releaseObject(ex)
            releaseObject(wb)
            releaseObject(ws)
        End Try
    End Sub
    ''' <summary>
    ''' Releases a COM reference and forces a garbage collection so the Excel process can exit; the
    ''' Catch absorbs failures such as a Nothing argument when Excel never started.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Column header texts in grid order, each wrapped in double quotes when quoted is True (used
    ''' by the CSV heading).
    ''' </summary>
    Private Function GetHeadings(ByVal quoted As Boolean) As String()
        Dim ncols As Integer = dgwWeighList.Columns.Count
        Dim i As Integer
        Dim risultato(ncols - 1) As String
        Dim apexes As String = ""

        If quoted Then apexes = """"
        For i = 0 To ncols - 1
            risultato(i) = apexes & dgwWeighList.Columns(i).HeaderText & apexes
        Next

        Return risultato
    End Function

    ''' <summary>
    ''' Cell texts of one grid row in column order; every cell must hold a value, because ToString
    ''' is called on it.
    ''' </summary>
    Private Function GetRowValues(ByVal row As Integer, ByVal quoted As Boolean) As String()
        Dim ncols As Integer = dgwWeighList.Columns.Count
        Dim i As Integer
        Dim risultato(ncols - 1) As String
        Dim apexes As String = ""

        If quoted Then apexes = """"

        For i = 0 To ncols - 1
            risultato(i) = apexes & dgwWeighList.Rows(row).Cells(i).Value.ToString & apexes
        Next

        Return risultato
    End Function

    Private Sub SaveCsv(ByVal filename As String)
        Dim sw As System.IO.StreamWriter = Nothing

        Try
            ' Overwrites any existing file and writes in the system default ANSI encoding; fields
            ' are joined with ";".
            sw = New System.IO.StreamWriter(filename, False, Encoding.Default)

            Dim i As Integer
            Dim row As String = ""

            Dim lista As String() = GetHeadings(True)

            For i = 0 To lista.Length - 1
                row &= lista(i)
                If i < lista.Length - 1 Then
                    row &= ";"
                End If
            Next

            sw.WriteLine(row)

            Dim rec As Integer
            For rec = 0 To dgwWeighList.Rows.Count - 1
                ' Data values are written unquoted, unlike the heading, so a value containing ";"
                ' would shift the columns.
                lista = GetRowValues(rec, False)

                row = ""
                For i = 0 To lista.Length - 1
                    row &= lista(i)
                    If i < lista.Length - 1 Then
                        row &= ";"
                    End If
                Next

                sw.WriteLine(row)
            Next

            ' Cleared only after every row was written, so a failed save still counts as unsaved.
            ' Any exception ends the save with an error message.
            mReceived = False
        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            'Chiude il file
            If Not sw Is Nothing Then
                sw.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' During a read this only sets mCancel, and the read loop sees it after SetBar's DoEvents.
    ''' With unsaved records it asks first; answering No keeps the form open, and Yes sets mAsked so
    ''' FormClosing skips its own prompt.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click

        If mCancelEnabled Then
            mCancel = True
        ElseIf mReceived Then
            If MessageBox.Show(mDictionary.GetText("TXT_WC_ASK_SAVE", DTXT_WC_ASK_SAVE), _
                               Application.ProductName, _
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                mAsked = True
                Close()
            End If
        Else
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Maps the scale's list error codes to messages: 3 not allowed, 4 not available, 39 empty
    ''' list, 32 no EEPROM, 31 read error; any other code, including unknown ones, gives the generic
    ''' EEPROM error.
    ''' </summary>
    Private Sub ManageListError(ByVal err As Integer)
        Select Case err
            Case 3
                MessageBox.Show(mDictionary.GetText("TXT_WC_NOT_ALLOWED_COMMAND", DTXT_WC_NOT_ALLOWED_COMMAND), _
                                Application.ProductName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case 4
                MessageBox.Show(mDictionary.GetText("TXT_WC_LIST_NOT_AVAILABLE", DTXT_WC_LIST_NOT_AVAILABLE), _
                                Application.ProductName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case 39
                MessageBox.Show(mDictionary.GetText("TXT_WC_NO_LIST_RECORDS", DTXT_WC_NO_LIST_RECORDS), _
                                Application.ProductName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case 32
                MessageBox.Show(mDictionary.GetText("TXT_WC_NO_EEPROM", DTXT_WC_NO_EEPROM), _
                                Application.ProductName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case 31
                MessageBox.Show(mDictionary.GetText("TXT_WC_EEPROM_READ_ERROR", DTXT_WC_EEPROM_READ_ERROR), _
                                Application.ProductName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Case Else
                MessageBox.Show(mDictionary.GetText("TXT_WC_EEPROM_ERROR", DTXT_WC_EEPROM_ERROR), _
                                Application.ProductName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select
    End Sub

    ''' <summary>
    ''' Enabling the timer runs the read on the next tick, outside the click handler.
    ''' </summary>
    Private Sub btnGet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGet.Click
        tmrRead.Enabled = True
    End Sub

    Private Sub SetBar(ByVal value As Integer, ByVal max As Integer)
        ' Percentage rounded by CInt and capped at 100; for example 7 of 9 gives 77.78, which
        ' becomes 78.
        Dim i As Double = value / max
        i *= 100
        Dim l As Integer = CInt(i)

        If l > 100 Then
            l = 100
        End If

        pgbBar.Value = l
        ' Pumps pending messages so the progress bar repaints and a Cancel click can reach
        ' btnClose_Click in the middle of the read loop.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Fetches record rec from the EEPROM and turns its text lines into a header array G and a
    ''' value array R, with element 0 holding the record number. It stores a CRecordList, creates
    ''' the columns on record 1, adds the row and may add a total row. Returns False when the scale
    ''' reports a failed record read.
    ''' </summary>
    Private Function ReadListRecord(ByVal rec As Integer, ByVal ms As Scale) As Boolean
        'Ottiene i dati allo strumento
        Dim rec_str As String
        Dim recok As Boolean
        rec_str = ms.GetEepromRecord(mPort, rec, recok)
        If recok Then
            'Elimina i capo linea
            rec_str = rec_str.Replace(vbLf, "")
            ' Line feeds are removed first, so splitting on carriage returns gives one element per
            ' text line.
            Dim lista As String() = rec_str.Split(vbCr)
            Dim il As Integer = 3
            'Notazione: 
            'Array R -> CSV
            'Array G -> CSV
            'Separa i dati e mette nell'array R. Gli headers stanno sull'array G
            Dim R As String() = {rec.ToString}, G As String() = {"RECORD"}
            Dim ir As Integer
            Dim lenr As Integer = 1
            Dim closing_record As Boolean = False
            For il = 3 To lista.Length - 1
                If lista(il) <> "" AndAlso lista(il).IndexOf("CRC=") < 0 Then
                    Dim line As String = lista(il).Trim
                    'Aggiunge due elementi negli array
                    ReDim Preserve R(lenr)
                    ReDim Preserve G(lenr)
                    'Estrae le informazioni
                    If il = 4 Then
                        ' Line index 4 is kept whole as the date/time value, with a translated
                        ' header.
                        R(lenr) = line
                        G(lenr) = mDictionary.GetText("TXT_WC_DATETIME", DTXT_WC_DATETIME)
                    Else
                        'Lo spazio divide
                        ir = line.IndexOf(" ")
                        ' A line such as "GROSS 12.5 kg" splits at its first space into header
                        ' "GROSS" and value "12.5 kg". A line with no such space leaves both slots
                        ' empty but still takes a column.
                        If ir > 0 Then
                            Dim v1 As String = line.Substring(0, ir)
                            Dim v2 As String = line.Substring(ir)
                            v1 = v1.Trim
                            v2 = v2.Trim
                            G(lenr) = v1
                            R(lenr) = v2
                            If il = 3 Then
                                ' A "*" in the value from line index 3 marks the record that
                                ' closes a group; the text before the star is kept and the rest is
                                ' dropped.
                                Dim xast As Integer = v2.IndexOf("*")
                                'Il campo si presenta nella forma NNNN* UM
                                If xast > 0 Then
                                    v2 = v2.Substring(0, xast).Trim
                                    R(lenr) = v2
                                    closing_record = True
                                End If
                            End If
                        End If
                    End If
                    lenr += 1
                End If
            Next
            'Serve al controllo di correttezza della riga
            'ciascun record deve avere come elemento finale la sua unita' di misura
            Dim U As String = ""
            ' The unit is taken from R(3), so each record needs at least three fields after the
            ' record number. For example "12.5 kg" gives U = "kg".
            Dim UM As String = R(3)
            ir = UM.IndexOf(" ")
            If ir > 0 Then
                U = UM.Substring(ir + 1)
            End If
            'Metodo del clock
            ReDim Preserve G(G.Length) : G(G.Length - 1) = "UM"
            ReDim Preserve R(R.Length) : R(R.Length - 1) = U
            'Visualizza l'array G (readers) ed R (rows)
            If mWeighListRecord Is Nothing Then
                mWeighListRecord = New List(Of CRecordList)
            End If
            'Aggiunge l'elemento
            Dim wrec As New CRecordList
            wrec.Scale = R(1)
            wrec.DateTime = R(2)
            'Controlla se si presentano i campi netto lordo tara
            Dim nfields As Integer
            ' Seven or more elements mean record, two leading fields, gross, tare, net and unit;
            ' otherwise R(3) is the only weight, taken as net.
            If R.Length > 6 Then
                'Si presentano i campi
                wrec.Gross = R(3)
                wrec.Tare = R(4)
                wrec.Net = R(5)
                nfields = 3
            Else
                'Si presentano i campi
                wrec.Gross = "0"
                wrec.Tare = "0"
                wrec.Net = R(3)
                nfields = 1
            End If
            wrec.ClosingRecord = closing_record
            mWeighListRecord.Add(wrec)
            'Sostituisce il separatore decimale dei pesi
            Dim last_index As Integer = 3 + nfields - 1

            ' last_index is 5 for three weights and 3 for one. Each weight is cut at its first
            ' space to drop the unit, for example "12,5 kg" becomes "12,5", and then gets the
            ' local separator, giving "12.5" when mDecsep is ".". Values with no space are left as
            ' they are.
            For il = 3 To last_index
                'Elimina gli spazi dal numero
                ir = R(il).IndexOf(" ")
                If ir > 0 Then
                    R(il) = R(il).Substring(0, ir)
                    R(il) = R(il).Replace(mFromDecsep, mDecsep)
                End If
            Next

            If Not R Is Nothing AndAlso R.Length > 0 Then
                'Colonne
                If rec = 1 Then
                    ' Columns come from the first record's headers only, so later records are
                    ' assumed to have the same layout; tmrRead_Tick clears the columns before
                    ' reading from record 1.
                    For ir = 0 To G.Length - 1
                        dgwWeighList.Columns.Add("c_" & G(ir), G(ir))
                        dgwWeighList.Columns(dgwWeighList.Columns.Count - 1).SortMode = DataGridViewColumnSortMode.NotSortable
                        If ir = 0 Then
                            'Consegna
                            dgwWeighList.Columns(ir).Width = 60
                        ElseIf ir = 1 Then
                            'Data/ora
                            dgwWeighList.Columns(ir).Width = 80
                        ElseIf ir >= 3 AndAlso ir <= 5 Then
                            'Consegna
                            dgwWeighList.Columns(ir).Width = 85
                        ElseIf ir = 6 Then
                            'Unita'
                            dgwWeighList.Columns(ir).Width = 50
                        End If
                    Next
                End If
                'Aggiunge la riga
                dgwWeighList.Rows.Add(R)
                If closing_record Then
                    ' IIf passes net_only = True when the record had a single weight, so the total
                    ' row matches the five-column layout.
                    ManageTotal(IIf(nfields > 1, False, True))
                End If
                'Si deve posizionare in modo da vedere l'ultima riga inserita
                Dim vrows As Integer = dgwWeighList.Height / dgwWeighList.Rows(0).Height
                Dim firstr As Integer
                ' Scrolls so the newest row stays visible; for example 30 rows in a grid fitting
                ' 10 gives 30 - 10 + 1 = 21 as the first displayed row.
                firstr = dgwWeighList.Rows.Count - vrows + 1
                If Me.WindowState <> FormWindowState.Minimized AndAlso firstr > 0 Then
                    dgwWeighList.FirstDisplayedScrollingRowIndex = firstr
                End If
            End If
        Else
            recok = False
        End If

        ' A failed record read makes the caller show an error and stop reading.
        ReadListRecord = recok
    End Function

    ''' <summary>
    ''' Appends a total row for the group that ends at the last stored record. The group starts just
    ''' after the previous closing record, or at the first record if there is none. Net weights are
    ''' converted to kg and summed, with enough decimals to keep gram or pound precision.
    ''' </summary>
    Private Sub ManageTotal(Optional ByVal net_only As Boolean = False)
        Dim i As Integer
        'Ottiene l'ultima riga, la somma di ogni singolo intervallo. Si basa sulla mWeighListRecord (non legge i dati dall'array)
        'Trova la posizione in cui deve iniziare il record
        Dim last_index As Integer = mWeighListRecord.Count - 1
        Dim index As Integer
        Dim tot As Double = 0
        Dim ndec As Integer = 0
        Dim n As Integer

        If mWeighListRecord.Count > 1 Then
            ' For example, with closing records at 2 and 6 and last_index 6, the scan stops at 2
            ' and the group is 3 to 6. Without an earlier closing record the loop ends at -1, so
            ' the group starts at 0.
            For index = last_index - 1 To 0 Step -1
                If mWeighListRecord(index).ClosingRecord Then Exit For
            Next index
            index += 1
        Else
            index = last_index
        End If
        'Somma tutti gli elementi di netto -> esprime la somma in Kg
        'Trova il numero di decimali in g, LB e T
        For i = index To last_index
            Dim sval As String = ""
            Dim sum As String = ""
            Dim dec As Integer = 0
            ' Only net values that parse as "value unit" are summed; others add nothing and do not
            ' affect the decimals.
            If GetValueUmDec(mWeighListRecord(i).Net, sval, sum, dec) Then
                tot += ToKg(mWeighListRecord(i).Net)
                ' Grams and pounds need three more decimals once converted to kg; for example "250
                ' g" with dec 0 gives ndec 3. Kilograms keep their own decimals, and tonnes add
                ' none.
                If sum = "g" OrElse sum = "lb" Then
                    If ndec < 3 + dec Then ndec = 3 + dec
                ElseIf sum = "kg" Then
                    If ndec < dec Then ndec = dec
                ElseIf sum = "t" Then

                End If
            End If
        Next
        Dim R As String()
        ' Five elements for the net-only layout (record, field, date, net, unit) and seven for
        ' gross/tare/net.
        If net_only Then
            ReDim R(4)
        Else
            ReDim R(6)
        End If
        R(0) = mDictionary.GetText("TXT_WC_TOTAL", DTXT_WC_TOTAL)
        R(1) = ""
        R(2) = mWeighListRecord(mWeighListRecord.Count - 1).DateTime
        'Esprime il totale in g
        tot *= 10 ^ ndec
        ' The total is scaled to an integer count of the smallest decimal unit; for example 1.25
        ' kg with ndec 2 gives n = 125. A scaled total beyond the Integer range raises an
        ' overflow.
        n = tot
        Dim sn As String = ""
        Dim s9 As String = ""
        If ndec > 0 Then
            ' Splits n into whole and fraction parts, padding the fraction with zeros; for example
            ' 105 with ndec 2 gives "1" and "05", so "1.05". s9 is a zero with the same decimals,
            ' used as the tare.
            sn = (n \ CInt(10 ^ ndec)).ToString & mDecsep & (n Mod (10 ^ ndec)).ToString.PadLeft(ndec, "0")
            s9 = "0" & mDecsep & New String("0"c, ndec)
        Else
            sn = n.ToString
            s9 = "0"
        End If
        R(3) = sn
        If net_only Then
            R(4) = "kg"
        Else
            R(4) = s9
            R(5) = sn
            R(6) = "kg"
        End If
        dgwWeighList.Rows.Add(R)
        ' The Tag holds the untranslated constant, so CellFormatting recognises total rows in any
        ' display language.
        dgwWeighList.Rows(dgwWeighList.Rows.Count - 1).Tag = DTXT_WC_TOTAL
    End Sub

    ''' <summary>
    ''' Splits "value unit" at the first space and counts the digits after "." or ","; for example
    ''' "12.50 kg" gives "12.50", "kg" and 2. Returns False when the space is missing, first or
    ''' last, and the ByRef outputs are then left unchanged.
    ''' </summary>
    Private Function GetValueUmDec(ByVal svalue As String, ByRef sval As String, ByRef sum As String, ByRef dec As Integer) As Boolean
        'Preleva i valori da uno stringone
        'GrossUm: xxxx yyy -> sval=xxxx, sum="yyy"
        'Calcola anche il numero di decimali dopo la virgola
        Dim ret As Boolean
        Dim ir As Integer

        ir = svalue.IndexOf(" ")
        ret = False
        If ir > 0 AndAlso ir < svalue.Length - 1 Then
            sval = svalue.Substring(0, ir).Trim
            sum = svalue.Substring(ir).Trim
            If sval.Length > 0 AndAlso sum.Length > 0 Then
                ret = True
                'Trova il numero di decimali
                If sval.IndexOf(".") > 0 Then
                    dec = sval.Length - sval.IndexOf(".") - 1
                ElseIf sval.IndexOf(",") > 0 Then
                    dec = sval.Length - sval.IndexOf(",") - 1
                Else
                    dec = 0
                End If
            End If
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Returns the weight in kilograms: grams are divided by 1000, tonnes multiplied by 1000 and
    ''' pounds divided by 2.20462; any other unit, including kg, is returned as parsed. For example
    ''' "500 g" gives 0.5. Text without a unit, or that fails to parse, gives 0.
    ''' </summary>
    Private Function ToKg(ByVal svalue As String) As Double
        'Converte tutti i valori in kg
        Dim v As String = ""
        Dim u As String = ""
        Dim d As Integer = 0
        Dim ret As Double = 0

        If GetValueUmDec(svalue, v, u, d) Then
            ' The separator is swapped before Double.TryParse, which reads the number with the
            ' current culture, matching how Load chose mDecsep.
            v = v.Replace(mFromDecsep, mDecsep)
            If Double.TryParse(v, ret) Then
                Select Case u
                    Case "g"
                        ret /= 1000
                    Case "t"
                        ret *= 1000
                    Case "lb"
                        ret /= 2.20462
                    Case Else
                        'Do nothing
                End Select
            Else
                ret = 0
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' After confirmation, formats the scale's list EEPROM with weigh requests paused, then resumes
    ''' them whatever the outcome; the grid is left as it is.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        'Cancella la lista pesata
        If MessageBox.Show(mDictionary.GetText("TXT_WC_ASK_DELETE_LIST", DTXT_WC_ASK_DELETE_LIST), _
                           Application.ProductName, _
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            mWManager.StopWeiReq()
            Dim ms As New Scale
            If ms.FormatEeprom(mPort) Then
                MessageBox.Show(mDictionary.GetText("TXT_WC_LIST_DELETED", DTXT_WC_LIST_DELETED), _
                                Application.ProductName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(mDictionary.GetText("TXT_WC_LIST_DELETE_FAILED", DTXT_WC_LIST_DELETE_FAILED), _
                                Application.ProductName, _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            mWManager.StartWeiReq()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing with an empty grid. An existing file is deleted first, so a locked or read-only
    ''' file is reported by name before any export starts. The format then follows the extension,
    ''' compared case-insensitively.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If dgwWeighList.Rows.Count > 0 Then
            If dlgSave.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim filename As String = dlgSave.FileName
                'Cancella il file se gia' esiste
                If System.IO.File.Exists(filename) Then
                    Try
                        System.IO.File.Delete(filename)
                    Catch ex As Exception
                        MessageBox.Show(String.Format(mDictionary.GetText("TXT_WC_DELETE_ERROR", DTXT_WC_DELETE_ERROR), filename), _
                                        Application.ProductName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End Try
                End If

                Dim fi As New System.IO.FileInfo(filename)

                If fi.Extension.ToLower = ".csv" Then
                    SaveCsv(filename)
                ElseIf fi.Extension.ToLower = ".xls" Then
                    Try
                        SaveExcel(filename)
                    Catch ex As Exception
                        MessageBox.Show(mDictionary.GetText("TXT_WC_NO_EXCEL", DTXT_WC_NO_EXCEL), _
                                        Dallaza.Product.WCName, _
                                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Else
                    MessageBox.Show(mDictionary.GetText("TXT_WC_UNKNOWN_FILETYPE", DTXT_WC_UNKNOWN_FILETYPE), _
                                    Application.ProductName, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Translates the captions, sets the icon, and works out the decimal separators before any read
    ''' can run.
    ''' </summary>
    Private Sub FWeighList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Traduce il testo
        Text = mDictionary.GetText("TXT_WC_WEIGH_LIST", DTXT_WC_WEIGH_LIST)
        btnClose.Text = mDictionary.GetText("TXT_WC_CLOSE", DTXT_WC_CLOSE)
        btnGet.Text = mDictionary.GetText("TXT_WC_GETLIST", DTXT_WC_GETLIST)
        btnDelete.Text = mDictionary.GetText("TXT_WC_DELLIST", DTXT_WC_DELLIST)
        btnSave.Text = mDictionary.GetText("TXT_WC_SAVELIST", DTXT_WC_SAVELIST)
        'Imposta l'icona
        If Not Dallaza.Product.WCIcon Is Nothing Then
            Me.Icon = Dallaza.Product.WCIcon
        Else
            Me.Icon = My.Resources.IconaDallaza32
        End If

        'Determina i separatori decimali
        Dim v As Double = 1.5
        Dim s As String
        ' If the culture writes 1.5 as "1.5", incoming "," becomes "."; otherwise incoming "."
        ' becomes ",".
        s = v.ToString
        If s = "1.5" Then
            mFromDecsep = ","
            mDecsep = "."
        Else
            mFromDecsep = "."
            mDecsep = ","
        End If

        ' The timer fires only once the form is running, so auto-read starts after the form has
        ' loaded.
        If mAutoRead Then
            tmrRead.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs one full list read. Weigh requests are paused so the port is free. The EEPROM is
    ''' checked, and the record count is read before the baud rate is raised. Each record is then
    ''' fetched with progress, remaining time and Cancel support.
    ''' </summary>
    Private Sub tmrRead_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRead.Tick
        ' Disabled at once so each Get click or auto-read gives exactly one read.
        tmrRead.Enabled = False
        'Innalza la velocita' di comunicazione
        mWManager.StopWeiReq()
        ' The read requires the CommPort to be a SerialPort; its current baud rate is kept so it
        ' can be restored afterwards.
        Dim serial As SerialPort = DirectCast(mPort, SerialPort)
        Dim oldBR As Integer = serial.Port232.BaudRate
        'Legge i dati
        Dim ms As New Scale
        ' 0 means the EEPROM is present; any other value is an error code passed to
        ' ManageListError.
        Dim ieeprom As Integer = ms.GetEepromPresent(mPort)
        If ieeprom = 0 Then
            'Ottiene il numero totale dei record
            Dim nrecs As Integer
            Dim erec As Boolean
            ' When erec is False, nrecs holds an error code instead of a count.
            nrecs = ms.GetEepromAvailableRecords(mPort, erec)
            If erec Then
                If nrecs > 0 Then
                    ms.SetHighBaudRate(mPort)
                    'Tempo iniziale
                    Dim input_start As Double = DateAndTime.Timer
                    'Qua dentro legge i records dall'eeprom
                    pgbBar.Value = 0
                    pgbBar.Visible = True
                    dgwWeighList.Rows.Clear()
                    dgwWeighList.Columns.Clear()
                    ' Layout is suspended while rows are added and resumed after the loop,
                    ' including when the loop ends early.
                    dgwWeighList.SuspendLayout()
                    EnableButtons(False)
                    Dim rec As Integer
                    mCancel = False
                    lblRec.Text = ""
                    lblRec.Visible = True
                    ' Records are numbered from 1. A failed record shows its number and stops the
                    ' loop; Cancel stops it before the next record.
                    For rec = 1 To nrecs
                        If mCancel Then Exit For
                        Dim ret As Boolean = ReadListRecord(rec, ms)
                        If Not ret Then
                            Dim s As String = mDictionary.GetText("TXT_WC_LW_RECERR", DTXT_WC_LW_RECERR)
                            Dim smex As String = String.Format(s, CStr(rec))
                            MessageBox.Show(smex, _
                                            Application.ProductName, _
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit For
                        End If
                        'Mostra il risultato in barra
                        SetBar(rec, nrecs)
                        Dim now As Double = DateAndTime.Timer
                        'Mostra il testo
                        ShowRemTime(input_start, now, rec, nrecs)
                    Next
                    dgwWeighList.ResumeLayout()
                    ' rec reaches nrecs + 1 only when every record was read, so only then does the
                    ' bar show 100 for half a second.
                    If rec = nrecs + 1 Then
                        pgbBar.Value = 100
                        Thread.Sleep(500)
                    End If
                    pgbBar.Visible = False
                    lblRec.Visible = False
                    EnableButtons(True)
                    ' rec is at least 1 after the loop, so mReceived is set even when the read was
                    ' cancelled or stopped on an error.
                    If rec > 0 Then mReceived = True
                Else
                    MessageBox.Show(mDictionary.GetText("TXT_WC_NO_LIST_RECORDS", DTXT_WC_NO_LIST_RECORDS), _
                                    Application.ProductName, _
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                ManageListError(nrecs)
            End If
        Else
            ManageListError(ieeprom)
        End If
        'Ripristina la velocita' di connessione 
        If serial.Port > 0 AndAlso serial.Port232.BaudRate = 115200 Then
            'L'eventuale RocketPort gestisce internamente il cambiamento di velocita'
            serial.SetBaudRate(oldBR)
        End If
        ' Runs on every path. Before it, the baud rate goes back to oldBR only when the port
        ' number is positive and the rate is 115200.
        mWManager.StartWeiReq()
    End Sub

    ''' <summary>
    ''' False locks Get, Delete and Save and turns Close into Cancel through mCancelEnabled; True
    ''' restores them.
    ''' </summary>
    Private Sub EnableButtons(ByVal enable As Boolean)
        btnGet.Enabled = enable
        btnDelete.Enabled = enable
        btnSave.Enabled = enable
        If Not enable Then
            btnClose.Text = mDictionary.GetText("TXT_WC_CANCEL", DTXT_WC_CANCEL)
        Else
            btnClose.Text = mDictionary.GetText("TXT_WC_CLOSE", DTXT_WC_CLOSE)
        End If
        mCancelEnabled = Not enable
    End Sub

    ''' <summary>
    ''' Estimates the remaining time as the average seconds per record times the records left; for
    ''' example 20 s after 10 of 40 gives 2 s each, 60 s left, shown as "1:00".
    ''' </summary>
    Private Sub ShowRemTime(ByVal starttime As Double, ByVal now As Double, ByVal index As Integer, ByVal recs As Integer)
        Dim ttime As Double = now - starttime
        Dim mtime As Double = ttime / index
        Dim remsec As Double = mtime * (recs - index)
        Dim seconds As Integer = CInt(remsec)
        Dim minutes As Integer = seconds \ 60
        seconds = seconds - 60 * minutes
        Dim sm As String = minutes.ToString
        Dim ss As String = seconds.ToString

        While (ss.Length < 2)
            ss = "0" & ss
        End While

        lblRec.Text = "R. " & index.ToString & " / " & recs.ToString & "  " & mDictionary.GetText("TXT_REMAINING_TIME", DTXT_REMAINING_TIME) & " " & sm & ":" & ss
    End Sub

    ''' <summary>
    ''' Blocks every close during a read, including the window's own close button. With unsaved
    ''' records it asks unless btnClose_Click already did; answering No cancels the close.
    ''' </summary>
    Private Sub FWeighList_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If mCancelEnabled Then
            e.Cancel = True
        ElseIf mReceived And Not mAsked Then
            If MessageBox.Show(mDictionary.GetText("TXT_WC_ASK_SAVE", DTXT_WC_ASK_SAVE), _
                               Application.ProductName, _
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rows tagged as totals get a lime background; when the first selected row is a total row, its
    ''' selection colour is red instead.
    ''' </summary>
    Private Sub dgwWeighList_CellFormatting(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dgwWeighList.CellFormatting
        'Colora le righe che hanno il tag totale
        If dgwWeighList.Rows(e.RowIndex).Tag IsNot Nothing AndAlso dgwWeighList.Rows(e.RowIndex).Tag = DTXT_WC_TOTAL Then
            If dgwWeighList.SelectedRows.Count > 0 AndAlso dgwWeighList.SelectedRows(0).Index = e.RowIndex Then
                e.CellStyle.SelectionBackColor = Color.Red
            Else
                e.CellStyle.BackColor = Color.Lime
            End If
        End If
    End Sub
End Class
