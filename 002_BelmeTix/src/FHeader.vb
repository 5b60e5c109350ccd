' Edits one printer header record (name, notes, up to four text lines with their fonts, a
' print-enabling mode and a target printer) inside a modal dialog. The dialog works on a clone of
' the caller's Header, which replaces the caller's reference only after at least one save. Loading
' fills the controls from the clone, any edit enables Save and disables Send, and saving writes
' the controls back into the clone while keeping the dialog open. Send and Get move the header to
' and from the instrument over a serial port found by ScanPort. A timer either re-tests whether
' the instrument answers a version command, or, in receive-and-exit mode, steps through Get, Save
' and Close by itself.
Imports System.ComponentModel
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Dallaza
Imports Dallaza.Communication
Imports Dallaza.Instruments

Public Class FHeader
    Inherits FormSimpleDialog

#Region " Codice generato da Progettazione Windows Form "

    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        'Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent

    End Sub

#End Region

#Region " Private Data "

    ''' <summary>
    ''' Working copy of the header being edited; every control is loaded from it and written back
    ''' into it, and the caller's object is never touched directly.
    ''' </summary>
    Private WithEvents THeader As Header

    ''' <summary>
    ''' Scale taken from the edited header; its language picks a default printer and its firmware
    ''' version drives the capital-letters warning.
    ''' </summary>
    Private mScale As Scale
    ''' <summary>
    ''' Becomes True after the first successful save and is what EDIT returns, so closing without
    ''' saving reports False.
    ''' </summary>
    Private bFlag As Boolean = False
    ''' <summary>
    ''' When True, the timer runs the automatic Get, Save and Close sequence instead of the periodic
    ''' setup test.
    ''' </summary>
    Private mRxAndExit As Boolean
    ''' <summary>
    ''' State of the automatic sequence; the Get and Save handlers advance it from RECEIVING and
    ''' SAVING so the next timer tick can move on.
    ''' </summary>
    Private mRxStatus As RXSTATUS = RXSTATUS.IDLE

#End Region

    'The text in English are stored as default
#Region " Language Texts "

    ''' <summary>
    ''' English defaults, passed as the fallback argument to the dictionary lookup when a translated
    ''' text is missing.
    ''' </summary>
    Private Const DTXT_HEADER_MANAGEMENT As String = "Header's management"
    Private Const DTXT_HEADER_SENT As String = "Headers sent!"
    Private Const DTXT_HEADER_SEND As String = "Send Headers"
    Private Const DTXT_HEADER_NOSEND As String = "Can't send Headers!"
    Private Const DTXT_HEADER_NOGET As String = "Can't get Headers!"
    Private Const DTXT_HEADER_GET As String = "Get Headers"

    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_DB_NOTES As String = "Notes"
    Private Const DTXT_HEADER_NUMBER As String = "Lines"
    Private Const DTXT_HEADER_ENABLE As String = "Enabling"
    Private Const DTXT_HEADER_H1 As String = "Header 1"
    Private Const DTXT_HEADER_H2 As String = "Header 2"
    Private Const DTXT_HEADER_H3 As String = "Header 3"
    Private Const DTXT_HEADER_H4 As String = "Header 4"
    Private Const DTXT_HEADER_FONT As String = "Font"
    Private Const DTXT_HEADER_TEXT As String = "Text"
    Private Const DTXT_HEADER_CLEARBTN As String = "Clear"
    Private Const DTXT_MENU_FILE_SAVE As String = "&Save"
    Private Const DTXT_MENU_FILE_EXIT As String = "E&xit"
    Private Const DTXT_TABLE_SEND As String = "Send"
    Private Const DTXT_TABLE_GET As String = "Get"
    Private Const DTXT_PRN_PRINTER As String = "Printer"

    Private Const DTXT_HEADER_NO_SETUP As String = "The instrument is not in setup enviroment: headers will not be saved and will be actived only to next turn-off."
    Private Const DTXT_HEADER_INSNAME As String = "Insert headers' name please"
    Private Const DTXT_HEADER_NO As String = "No (Header)"
    Private Const DTXT_HEADER_1ST_TOT As String = "Prints header only in the first totalization (in the totalizer mode)"
    Private Const DTXT_HEADER_TOT As String = "Prints header in each totalization (in the totalizer mode)"
    Private Const DTXT_HEADER_BOTH As String = "Prints header in each totalization and in total (in the totalizer mode)"

#End Region

#Region " Interface "

    ''' <summary>
    ''' Shows the dialog modally on a clone of HeaderToEdit and, only if a save happened, points the
    ''' ByRef argument at the edited clone. The Load handler reads THeader and mScale, so a header
    ''' must be passed for the dialog to fill its controls.
    ''' </summary>
    Public Function EDIT(Optional ByRef HeaderToEdit As Header = Nothing, Optional ByVal rx_and_exit As Boolean = False) As Boolean
        If Not (HeaderToEdit Is Nothing) Then
            THeader = CType(HeaderToEdit.Clone(), Header)
            mScale = THeader.Scale
        End If
        mRxAndExit = rx_and_exit
        Me.ShowDialog()
        If bFlag Then
            HeaderToEdit = THeader
        End If
        Return bFlag
    End Function

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Save and Send are kept mutually exclusive: while there are unsaved edits Save is on and Send
    ''' is off, so what goes to the instrument is always the saved state.
    ''' </summary>
    Private Sub EnableSave(ByVal Mode As Boolean)
        cmdOk.Enabled = Mode
        cmdSend.Enabled = Not (Mode)
    End Sub

    ''' <summary>
    ''' Get follows Mode, while Send also needs the header to have at least one line; Number comes
    ''' from THeader, so it reflects the last loaded or saved value, not the combo.
    ''' </summary>
    Private Sub EnableModifies(ByVal Mode As Boolean)
        Dim mFlag As Boolean
        'Raw enabling
        mFlag = (THeader.Number = 0)
        cmdGet.Enabled = Mode
        cmdSend.Enabled = (Mode And (Not (mFlag)))
    End Sub

    ''' <summary>
    ''' Runs on first show and again after a successful Get, refilling every control from THeader.
    ''' </summary>
    Private Sub FHeader_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim mFlag As Boolean

        ' True means the stored printer was not found and a substitute was picked, so Save stays
        ' enabled below to let the user persist the substitution.
        mFlag = LoadPrinters()
        LoadLanguageTexts()

        ' Starting the timer here means the automatic sequence or the periodic setup test begins
        ' once the form is loaded.
        tmrTest.Enabled = True

        'Insert current data on the table
        txtName.Text = THeader.Name
        txtNotes.Text = THeader.Notes

        Try
            ' With no stored printer, the list is searched from the end for an entry named like
            ' the scale language; generic printers are appended after installed ones, so a generic
            ' match wins over an installed one with the same name.
            If THeader.Printer = "" Then
                Dim ScaleLang As String = mScale.Language
                Dim In_Index As Integer
                For In_Index = cboPrinter.Items.Count - 1 To 0 Step -1
                    If (CType(cboPrinter.Items.Item(In_Index), Printer.GenericPrinter).Name = ScaleLang) Then
                        cboPrinter.SelectedIndex = In_Index
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure while reading the scale language or casting an item falls back to the
            ' first entry.
            cboPrinter.SelectedIndex = 0
        End Try

        If cboPrinter.SelectedIndex < 0 Then
            cboPrinter.SelectedIndex = 0 'Select generic printer
        End If

        ' Setting these texts raises their TextChanged handlers, which can raise the line count
        ' and enabling mode and also enable Save; the final EnableSave call below undoes the
        ' latter.
        txtText1.Text = THeader(1).Text.TrimEnd
        txtText2.Text = THeader(2).Text.TrimEnd
        txtText3.Text = THeader(3).Text.TrimEnd
        txtText4.Text = THeader(4).Text.TrimEnd

        ' The line-count items are assumed to be listed from 0 upward, so the stored count is used
        ' directly as the index; the change handler then enables the matching line controls.
        cboNumber.SelectedIndex = THeader.Number
        ' The enabling items are added in Header.HeaderEnabling order by LoadLanguageTexts, so the
        ' enum value is the index.
        cboEnabled.SelectedIndex = CType(THeader.Enabled, Integer)

        ' Fonts are stored as 1-based digit strings and shown as 0-based indexes, e.g. font "2"
        ' selects index 1; the save path adds 1 back.
        cboFont1.SelectedIndex = Integer.Parse(THeader(1).Font) - 1
        cboFont2.SelectedIndex = Integer.Parse(THeader(2).Font) - 1
        cboFont3.SelectedIndex = Integer.Parse(THeader(3).Font) - 1
        cboFont4.SelectedIndex = Integer.Parse(THeader(4).Font) - 1

        ' A header with a name or notes is treated as already existing, so Get and possibly Send
        ' are offered; a blank one only allows typing.
        EnableModifies((THeader.Name <> "") Or (THeader.Notes <> ""))
        ' Must come after all control assignments above, because their change handlers force Save
        ' on.
        EnableSave(mFlag)

        If mRxAndExit Then
            ' A short interval lets the automatic sequence start soon after the form appears.
            tmrTest.Interval = 500
        ElseIf FMain.ComEnabled Then
            TestSetup()
        End If
        CheckOldHeaders()
    End Sub

    ''' <summary>
    ''' Load printers to set the pringting language of this header
    ''' </summary>
    ''' <returns>
    ''' True if is NOT loaded a specific printers and relative setup.</returns>
    ''' <remarks>Use the printer's type stored in the header to set the initial language printer. 
    ''' If a specific printer that the user had used before is not avaible, a generic printer (for other alphabet)
    ''' is used and this function returns true to trasmit a warning to the user.</remarks>
    Private Function LoadPrinters() As Boolean
        ' Becomes True only when a previously stored printer had to be replaced by another entry.
        Dim ManagerToReturn As Boolean = False
        ' Index of an entry whose name equals the stored printer exactly; stays -1 when none
        ' matches.
        Dim IntegralPrinterIndex As Integer = -1
        ' Index of the first generic printer sharing the stored printer's code page, used as a
        ' fallback when there is no exact match.
        Dim JollyPrinterIndex As Integer = -1
        ' Running position in the combo, shared by both loops so generic entries continue
        ' numbering after the installed ones.
        Dim InstalledIndex As Integer = 0
        Dim PrintersCollection() As String = Printer.GetPrinters
        Dim NewPrinter As Printer.GenericPrinter
        Dim Item As String
        'Get real printers
        cboPrinter.Items.Clear()
        For Each Item In PrintersCollection
            'Real printers
            NewPrinter = New Printer.GenericPrinter
            NewPrinter.Name = Item
            NewPrinter.TranslatedName = Item
            cboPrinter.Items.Add(NewPrinter)
            'Set selection
            If THeader.Printer <> "" Then
                ' The stored name is upper-cased with the invariant culture while the listed name
                ' is compared as it is.
                If THeader.Printer.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = Item Then
                    IntegralPrinterIndex = InstalledIndex
                End If
            End If
            InstalledIndex += 1
        Next
        'Get generic printers (to show the preview)
        Dim GenericPrinters() As Printer.GenericPrinter = Printer.GetGenericPrinters()
        For Each Item2 As Printer.GenericPrinter In GenericPrinters
            ' The display name gets a prefix so generic entries can be told apart from installed
            ' printers with similar names.
            Item2.TranslatedName = "Generic " + Item2.TranslatedName
            cboPrinter.Items.Add(Item2)
            'Set selection
            If THeader.Printer <> "" Then
                If THeader.Printer.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = Item2.Name Then
                    IntegralPrinterIndex = InstalledIndex
                End If
                ' Only the first generic printer with the same code page is kept; later matches
                ' leave it unchanged.
                If JollyPrinterIndex < 0 Then
                    Dim mPrinter1 As New Printer(Item2.Name)
                    Dim mPrinter2 As New Printer(THeader.Printer)
                    If mPrinter1.CodePage = mPrinter2.CodePage Then
                        JollyPrinterIndex = InstalledIndex
                    End If
                End If
            End If
            InstalledIndex += 1
        Next
        'Select previous printer
        If (IntegralPrinterIndex >= 0) Then
            cboPrinter.SelectedIndex = IntegralPrinterIndex
            cboPrinter.BackColor = SystemColors.Window
        Else
            Dim PrinterColor As Color
            If (JollyPrinterIndex >= 0) Then
                cboPrinter.SelectedIndex = JollyPrinterIndex
                PrinterColor = Color.Yellow
            Else
                cboPrinter.SelectedIndex = 0 ' Generic printer
                PrinterColor = Color.Red 'Charater set is totally different
            End If
            ' The warning and the coloured background appear only when a printer had actually been
            ' stored; a header that never had one simply gets the default.
            If THeader.Printer <> "" Then
                'Warn the prinrter was changed
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_CHANGED_HEADER_PRINTER", DTXT_CHANGED_HEADER_PRINTER), THeader.Printer, cboPrinter.Text), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                cboPrinter.BackColor = PrinterColor
                ManagerToReturn = True
            Else
                cboPrinter.BackColor = SystemColors.Window
            End If
        End If
        Return ManagerToReturn
    End Function

#Region " Clear "

    Private Sub cmdClear1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear1.Click
        txtText1.Text = ""
    End Sub

    Private Sub cmdClear2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear2.Click
        txtText2.Text = ""
    End Sub

    Private Sub cmdClear3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear3.Click
        txtText3.Text = ""
    End Sub

    Private Sub cmdClear4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear4.Click
        txtText4.Text = ""
    End Sub

#End Region

#Region " TextChanged "

    Private Sub txtText1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtText1.TextChanged
        If txtText1.Text.Length > 0 Then
            AfterTextChanged(txtText1)
            If cboNumber.SelectedIndex < 1 Then cboNumber.SelectedIndex = 1
            If cboEnabled.SelectedIndex = 0 Then cboEnabled.SelectedIndex = 1
        End If
        EnableSave(True)
    End Sub

    Private Sub txtText2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtText2.TextChanged
        If txtText2.Text.Length > 0 Then
            AfterTextChanged(txtText2)
            If cboNumber.SelectedIndex < 2 Then cboNumber.SelectedIndex = 2
            If cboEnabled.SelectedIndex = 0 Then cboEnabled.SelectedIndex = 1
        End If
        EnableSave(True)
    End Sub

    Private Sub txtText3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtText3.TextChanged
        If txtText3.Text.Length > 0 Then
            AfterTextChanged(txtText3)
            If cboNumber.SelectedIndex < 3 Then cboNumber.SelectedIndex = 3
            If cboEnabled.SelectedIndex = 0 Then cboEnabled.SelectedIndex = 1
        End If
        EnableSave(True)
    End Sub

    Private Sub txtText4_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtText4.TextChanged
        If txtText4.Text.Length > 0 Then
            AfterTextChanged(txtText4)
            If cboNumber.SelectedIndex < 4 Then cboNumber.SelectedIndex = 4
            If cboEnabled.SelectedIndex = 0 Then cboEnabled.SelectedIndex = 1
        End If
        EnableSave(True)
    End Sub

#End Region

    ''' <summary>
    ''' Called by the base dialog on acceptance. For the Save button it validates and saves but sets
    ''' e.Cancel so the dialog stays open; for any other sender only Save is disabled.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        Dim mFlag As Boolean = True
        If (sender Is cmdOk) Then
            'Save the value
            If txtName.Text = "" Then
                MessageBox.Show(FMain.Dictionary.GetText("TXT_HEADER_INSNAME", DTXT_HEADER_INSNAME), Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.Cancel = True
                Exit Sub
            End If
            THeader.Name = txtName.Text
            THeader.Notes = txtNotes.Text
            ' The combo text is parsed rather than its index, so it must hold a number such as
            ' "3".
            THeader.Number = Integer.Parse(cboNumber.Text)
            THeader(1).Text = txtText1.Text
            THeader(2).Text = txtText2.Text
            THeader(3).Text = txtText3.Text
            THeader(4).Text = txtText4.Text
            THeader.Enabled = CType(cboEnabled.SelectedIndex, Header.HeaderEnabling)
            THeader(1).Font = (cboFont1.SelectedIndex + 1).ToString
            THeader(2).Font = (cboFont2.SelectedIndex + 1).ToString
            THeader(3).Font = (cboFont3.SelectedIndex + 1).ToString
            THeader(4).Font = (cboFont4.SelectedIndex + 1).ToString
            ' The selected entry's name is passed through a Printer object and its Name is what
            ' gets stored; a single space is stored when nothing is selected.
            If cboPrinter.SelectedIndex >= 0 Then
                Dim mPrinter As New Printer(CType(cboPrinter.SelectedItem, Printer.GenericPrinter).Name)
                THeader.Printer = mPrinter.Name
            Else
                THeader.Printer = " "
            End If
            cboPrinter.BackColor = SystemColors.Window

            ' Save happens before Send is re-enabled, so Send always works from the persisted
            ' header.
            THeader.Save()
            EnableModifies(True)
            ' mFlag is always True on this path, so any completed save makes EDIT report success.
            bFlag = bFlag Or mFlag
            EnableSave(False)
            e.Cancel = True
            ' Lets the timer close the dialog on its next tick in receive-and-exit mode.
            mRxStatus = RXSTATUS.SAVED
        End If
        cmdOk.Enabled = False
    End Sub

#End Region

#Region " Action buttons "

    Private Sub cmdSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSend.Click

        ' The flag is held for the whole exchange; TestSetup is called with False below so it does
        ' not clear it before this handler ends.
        MMain.CommunicationFlag = True
        Dim SPort As SerialPort
        Dim mPorta As New ScanPort
        Dim mFlag As Boolean
        ' The port is searched for the scale version of the header; when no port is verified
        ' nothing is sent and no message appears.
        If (mPorta.Verify_Port(THeader.Scale.Version, False, False, False)) Then
            ' The form is disabled during the blocking write so no other button or timer-driven
            ' click can start a second exchange.
            Me.Enabled = False
            ' Set cursor as hourglass.
            MyBase.SetCursor(Cursors.WaitCursor)
            SPort = mPorta.FoundSerialPort
            ' The name of the printer currently selected in the combo, not the one saved in the
            ' header, goes to the instrument.
            mFlag = THeader.Write(SPort, CType(cboPrinter.SelectedItem, Printer.GenericPrinter).Name)
            ' Set cursor as default arrow.
            MyBase.SetCursor(Cursors.Default)
            Me.Enabled = True
            ' Re-checks whether the instrument answers, updating the setup warning after the
            ' write.
            TestSetup(False)
            If (mFlag) Then
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_HEADER_SENT", DTXT_HEADER_SENT), FMain.Dictionary.GetText("TXT_HEADER_SEND", DTXT_HEADER_SEND), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_HEADER_NOSEND", DTXT_HEADER_NOSEND), FMain.Dictionary.GetText("TXT_HEADER_SEND", DTXT_HEADER_SEND), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        ' The port is closed only if ScanPort opened it; a port that was already open is left for
        ' its owner.
        If Not (mPorta.WasOpen) Then mPorta.FoundSerialPort.Close()
        MMain.CommunicationFlag = False
    End Sub

    Private Sub cmdGet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGet.Click
        MMain.CommunicationFlag = True
        Dim SPort As SerialPort
        Dim mPorta As New ScanPort
        Dim mFlag As Boolean
        If (mPorta.Verify_Port(THeader.Scale.Version, False, False, False)) Then
            ' Set cursor as hourglass.
            Cursor.Current = Cursors.WaitCursor
            Me.Enabled = False
            SPort = mPorta.FoundSerialPort
            ' Read fills THeader directly, so on success the clone already holds the instrument's
            ' values before the controls are refreshed.
            mFlag = THeader.Read(SPort)
            ' Set cursor as default arrow.
            Cursor.Current = Cursors.Default
            Me.Enabled = True
            'Set font 'r ascii printers
            If Not (mFlag) Then
                MessageBox.Show(Me, FMain.Dictionary.GetText("TXT_HEADER_NOGET", DTXT_HEADER_NOGET), FMain.Dictionary.GetText("TXT_HEADER_GET", DTXT_HEADER_GET), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                ' Index 0 is the first list entry and is skipped; for any other selection each
                ' line, trimmed of trailing spaces, is converted through the printer's
                ' ViewAllString before display.
                If cboPrinter.SelectedIndex > 0 Then
                    Dim mPrinter As New Printer(cboPrinter.Text)
                    THeader(1).Text = mPrinter.ViewAllString(THeader(1).Text.TrimEnd(" "c))
                    THeader(2).Text = mPrinter.ViewAllString(THeader(2).Text.TrimEnd(" "c))
                    THeader(3).Text = mPrinter.ViewAllString(THeader(3).Text.TrimEnd(" "c))
                    THeader(4).Text = mPrinter.ViewAllString(THeader(4).Text.TrimEnd(" "c))
                End If
                ' Reusing the Load handler refills every control from the received header, and
                ' also reloads printers, texts, the setup test and the version check.
                FHeader_Load(sender, e)
                ' Called after the reload because the Load handler may disable Save, and received
                ' data must be saveable.
                EnableSave(True)
            End If
        End If
        If Not (mPorta.WasOpen) Then mPorta.FoundSerialPort.Close()
        MMain.CommunicationFlag = False
        ' RECEIVED is set whether or not the read succeeded, so the timer sequence goes on to save,
        ' or straight to closing when Save stays disabled.
        mRxStatus = RXSTATUS.RECEIVED
    End Sub

#End Region

#Region " SelectedIndexChanged "

    ''' <summary>
    ''' Enables the text, font and clear controls of lines up to the chosen count, then keeps
    ''' enabling consistent: a count of 0 forces "No", and a non-zero count with "No" selected
    ''' switches to the first mode.
    ''' </summary>
    Private Sub cboNumber_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboNumber.SelectedIndexChanged
        Dim mFlag As Integer = Integer.Parse(cboNumber.Text)
        EnableHeaderControl(1, (mFlag > 0))
        EnableHeaderControl(2, (mFlag > 1))
        EnableHeaderControl(3, (mFlag > 2))
        EnableHeaderControl(4, (mFlag > 3))
        Dim mFlag1 As Boolean = (mFlag = 0)
        Dim mFlag2 As Boolean = (cboEnabled.SelectedIndex > 0)
        If (mFlag1 And mFlag2) Then
            cboEnabled.SelectedIndex = 0
        ElseIf (Not (mFlag1) And (cboEnabled.SelectedIndex = 0)) Then
            cboEnabled.SelectedIndex = 1
        End If
    End Sub

    ''' <summary>
    ''' Inverse rule of the line-count handler. The two handlers set each other, but each changes a
    ''' value only when the pair is inconsistent, so the chain stops after one round.
    ''' </summary>
    Private Sub cboEnabled_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboEnabled.SelectedIndexChanged
        If cboEnabled.SelectedIndex = 0 Then cboNumber.Text = "0" Else If cboNumber.Text = "0" Then cboNumber.SelectedIndex = 1
    End Sub

#End Region

#Region " Modified "

    ''' <summary>
    ''' Any edit to these fields enables Save, which through EnableSave also disables Send until the
    ''' change is saved.
    ''' </summary>
    Private Sub Modificato(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNotes.TextChanged, txtName.TextChanged, cboNumber.SelectedIndexChanged, cboEnabled.SelectedIndexChanged, cboFont1.SelectedIndexChanged, cboFont2.SelectedIndexChanged, cboFont3.SelectedIndexChanged, cboFont4.SelectedIndexChanged
        EnableSave(True)
    End Sub

#End Region

    ''' <summary>
    ''' Depth-first search by control name through the container and all nested containers. The
    ''' first match is returned; when nothing matches the last recursive call yields Nothing, which
    ''' is returned, and an error while reading the container also ends with Nothing.
    ''' </summary>
    Private Function FindControl(ByVal Name As String, ByVal Container As Object) As Control
        Dim mCntrl As Control = Nothing
        Dim c As Control
        Try
            'Find control in the specified container
            For Each c In Container.Controls
                mCntrl = CType(c, Control)
                If (mCntrl.Name = Name) Then
                    Return mCntrl
                Else
                    'Find control inthe subcontainer
                    mCntrl = FindControl(Name, mCntrl)
                    If (mCntrl IsNot Nothing) Then
                        Return mCntrl
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
        Return mCntrl
    End Function

    ''' <summary>
    ''' Finds the three controls of one header line by their numbered names, e.g. index 2 gives
    ''' txtText2, cboFont2 and cmdClear2; any that is not found is skipped.
    ''' </summary>
    Private Sub EnableHeaderControl(ByVal Index As Integer, ByVal Mode As Boolean)
        Dim TextBoxControl As TextBox = CType(FindControl("txtText" + Index.ToString, Me), TextBox)
        Dim FontControl As ComboBox = CType(FindControl("cboFont" + Index.ToString, Me), ComboBox)
        Dim ClearControl As Button = CType(FindControl("cmdClear" + Index.ToString, Me), Button)
        If (TextBoxControl IsNot Nothing) Then
            TextBoxControl.Enabled = Mode
        End If
        If (FontControl IsNot Nothing) Then
            FontControl.Enabled = Mode
        End If
        If (ClearControl IsNot Nothing) Then
            ClearControl.Enabled = Mode
        End If
    End Sub

    Private Sub AfterTextChanged(ByVal TextBoxControl As TextBox)
    End Sub

    ''' <summary>
    ''' In receive-and-exit mode each tick advances one step: IDLE clicks Get, RECEIVED clicks Save
    ''' (or goes straight to SAVED when Save is disabled), SAVED clicks Cancel. Message boxes shown
    ''' during a click keep messages flowing, so ticks keep arriving; RECEIVING and SAVING make
    ''' those ticks do nothing until the running click updates the state.
    ''' </summary>
    Private Sub tmrTest_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrTest.Tick
        If mRxAndExit Then
            Select Case mRxStatus
                Case RXSTATUS.RECEIVING, RXSTATUS.SAVING
                Case RXSTATUS.IDLE
                    mRxStatus = RXSTATUS.RECEIVING
                    cmdGet.PerformClick()
                Case RXSTATUS.RECEIVED
                    mRxStatus = RXSTATUS.SAVING
                    If cmdOk.Enabled Then cmdOk.PerformClick() Else mRxStatus = RXSTATUS.SAVED
                Case RXSTATUS.SAVED
                    mRxStatus = RXSTATUS.CLOSING
                    cmdCancel.PerformClick()
                Case Else
            End Select
        Else
            ' Outside the automatic mode every tick re-tests whether the instrument answers,
            ' keeping the setup warning current.
            If FMain.ComEnabled Then TestSetup()
        End If
    End Sub

    Private Enum RXSTATUS
        IDLE
        RECEIVING
        RECEIVED
        SAVING
        SAVED
        CLOSING
    End Enum

    ''' <summary>
    ''' Verify the New headers're printable by the current version of the scale; if dosen't,
    ''' shows a warning message
    ''' </summary>
    ''' <remarks>The databases, since the program version 1.65, contains all the information
    ''' about the new headers (the scale vesion that allows to set the new headers).</remarks>
    Private Sub CheckOldHeaders()
        'Get current version
        Dim mFirmwareVersion As String = mScale.Version.Firmware_Name
        'Find the useful database
        Dim mScaleModels As New ScaleModels(True, False)
        If (mScaleModels.Models IsNot Nothing) Then
            If (mScaleModels.Models.Length > 0) Then
                Dim Index As Integer
                For Index = 0 To mScaleModels.Models.Length - 1
                    If (mScaleModels.Models(Index).Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = mFirmwareVersion.ToUpper(System.Globalization.CultureInfo.InvariantCulture)) Then
                        'Check the new headers limitation
                        Dim SpecificValue As String = mScaleModels.Models(Index).NewHeaders.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                        If (SpecificValue = "") Then Exit For 'No specification
                        If (SpecificValue = "NO") Then 'No new headers
                            lblOldHeaders.Visible = True
                            Exit Sub
                        Else
                            Dim rgx As New Regex("(?<rel>\d+)\.(?<subrel>\d{2})")
                            Dim mMatch As Match = rgx.Match(SpecificValue)
                            If Not (mMatch.Success) Then Exit For
                            Dim Release As Integer = Integer.Parse(mMatch.Groups("rel").Value)
                            Dim SubRelease As Integer = Integer.Parse(mMatch.Groups("subrel").Value)
                            Dim mLimitVer As Integer = Release * 100 + SubRelease
                            Dim mTheVer As Integer = Integer.Parse(mScale.Version.Firmware_Release) * 100 + Integer.Parse(mScale.Version.Firmware_SubRelease)
                            If (mTheVer >= mLimitVer) Then Exit For
                            lblOldHeaders.Visible = True
                            Exit Sub
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends a version command and shows the setup warning when no answer arrives. The shared port
    ''' is used when one exists, remembering whether it was open; otherwise a serial port is built
    ''' from Port.xml settings. The wait loop blocks the UI thread until the command reports Done.
    ''' </summary>
    Private Sub TestSetup(Optional ByVal setcomflag As Boolean = True)
        If setcomflag Then
            MMain.CommunicationFlag = True
        End If

        Dim bWasOpen As Boolean = False
        Dim cp As CommPort
        If FMain.CommunicationPort IsNot Nothing Then
            cp = FMain.CommunicationPort
            bWasOpen = cp.IsOpen
        Else
            cp = New SerialPort(Communication.Rs232.DeSerializePort("Port.xml"))
        End If

        Dim cmd As CommCommandVers
        cmd = New CommCommandVers(cp)

        cmd.Start(500)
        While Not cmd.Done
            Thread.Sleep(100)
        End While

        'Test the response length & show
        lblSetup.Visible = (cmd.Response.Length = 0)

        ' A port built here is always closed, while a shared port is closed only if it was closed
        ' before the test started.
        If FMain.CommunicationPort Is Nothing Then
            cp.Close()
        ElseIf Not bWasOpen Then
            cp.Close()
        End If

        ' Callers that already hold the communication flag pass False so the flag is not cleared
        ' under them.
        If setcomflag Then
            MMain.CommunicationFlag = False
        End If
    End Sub

    Private Sub FHeader_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Stops further ticks so no setup test or automatic click runs against a closed form.
        tmrTest.Enabled = False
    End Sub

#Region " Language "

    ''' <summary>
    ''' Each text is looked up by key with the English constant as fallback.
    ''' </summary>
    Private Sub LoadLanguageTexts()
        Me.Text = FMain.Dictionary.GetText("TXT_HEADER_MANAGEMENT", DTXT_HEADER_MANAGEMENT)

        lblName.Text = FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME)
        lblNotes.Text = FMain.Dictionary.GetText("TXT_DB_NOTES", DTXT_DB_NOTES)
        lblNumber.Text = FMain.Dictionary.GetText("TXT_HEADER_NUMBER", DTXT_HEADER_NUMBER)
        lblEnable.Text = FMain.Dictionary.GetText("TXT_HEADER_ENABLE", DTXT_HEADER_ENABLE)

        grpHeader1.Text = FMain.Dictionary.GetText("TXT_HEADER_H1", DTXT_HEADER_H1)
        grpHeader2.Text = FMain.Dictionary.GetText("TXT_HEADER_H2", DTXT_HEADER_H2)
        grpHeader3.Text = FMain.Dictionary.GetText("TXT_HEADER_H3", DTXT_HEADER_H3)
        grpHeader4.Text = FMain.Dictionary.GetText("TXT_HEADER_H4", DTXT_HEADER_H4)

        lblFont1.Text = FMain.Dictionary.GetText("TXT_HEADER_FONT", DTXT_HEADER_FONT)
        lblFont2.Text = FMain.Dictionary.GetText("TXT_HEADER_FONT", DTXT_HEADER_FONT)
        lblFont3.Text = FMain.Dictionary.GetText("TXT_HEADER_FONT", DTXT_HEADER_FONT)
        lblFont4.Text = FMain.Dictionary.GetText("TXT_HEADER_FONT", DTXT_HEADER_FONT)

        lblText1.Text = FMain.Dictionary.GetText("TXT_HEADER_TEXT", DTXT_HEADER_TEXT)
        lblText2.Text = FMain.Dictionary.GetText("TXT_HEADER_TEXT", DTXT_HEADER_TEXT)
        lblText3.Text = FMain.Dictionary.GetText("TXT_HEADER_TEXT", DTXT_HEADER_TEXT)
        lblText4.Text = FMain.Dictionary.GetText("TXT_HEADER_TEXT", DTXT_HEADER_TEXT)

        cmdClear1.Text = FMain.Dictionary.GetText("TXT_HEADER_CLEARBTN", DTXT_HEADER_CLEARBTN)
        cmdClear2.Text = FMain.Dictionary.GetText("TXT_HEADER_CLEARBTN", DTXT_HEADER_CLEARBTN)
        cmdClear3.Text = FMain.Dictionary.GetText("TXT_HEADER_CLEARBTN", DTXT_HEADER_CLEARBTN)
        cmdClear4.Text = FMain.Dictionary.GetText("TXT_HEADER_CLEARBTN", DTXT_HEADER_CLEARBTN)

        cmdOk.Text = FMain.Dictionary.GetText("TXT_MENU_FILE_SAVE", DTXT_MENU_FILE_SAVE)
        cmdCancel.Text = FMain.Dictionary.GetText("TXT_ST_MENU_FILE_EXIT", DTXT_MENU_FILE_EXIT)

        cmdSend.Text = FMain.Dictionary.GetText("TXT_TABLE_SEND", DTXT_TABLE_SEND)
        cmdGet.Text = FMain.Dictionary.GetText("TXT_TABLE_GET", DTXT_TABLE_GET)

        lblPrinter.Text = FMain.Dictionary.GetText("TXT_PRN_PRINTER", DTXT_PRN_PRINTER)

        lblSetup.Text = FMain.Dictionary.GetText("TXT_HEADER_NO_SETUP", DTXT_HEADER_NO_SETUP)

        lblOldHeaders.Text = FMain.Dictionary.GetText("TXT_HEADER_LIMITATION", DTXT_HEADER_LIMITATION)

        'tlpPrintHeader Items
        cboEnabled.Items.Clear()
        cboEnabled.Items.Add(FMain.Dictionary.GetText("TXT_HEADER_NO", DTXT_HEADER_NO))
        cboEnabled.Items.Add(FMain.Dictionary.GetText("TXT_HEADER_1ST_TOT", DTXT_HEADER_1ST_TOT))
        cboEnabled.Items.Add(FMain.Dictionary.GetText("TXT_HEADER_TOT", DTXT_HEADER_TOT))
        cboEnabled.Items.Add(FMain.Dictionary.GetText("TXT_HEADER_BOTH", DTXT_HEADER_BOTH))
    End Sub

#End Region

    ''' <summary>
    ''' Changing the printer counts as an edit, so it must be saved before Send is offered again.
    ''' </summary>
    Private Sub cboPrinter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPrinter.SelectedIndexChanged
        EnableSave(True)
    End Sub

    ''' <remarks>Printer's name inthe instrument, generic</remarks>
    Private Const DTXT_CHANGED_HEADER_PRINTER As String = "The printer '{0}' has been renamed in {1}." & vbCrLf & "Check if it is appropriate for your use."

    ''' <remarks>Old headers are limited to capital letters</remarks>
    Private Const DTXT_HEADER_LIMITATION As String = "With this scale version only capital letters are allowed"

End Class
