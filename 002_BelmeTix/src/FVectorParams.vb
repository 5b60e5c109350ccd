' Shows a dialog that edits the printer, line terminator and raw flag of a PrintVector. On load it
' lists the installed printers plus a "GENERIC" entry, lists the generic printer languages in a
' second box, and selects entries that match the stored values. Execute shows the dialog modally.
' OnAccepted writes the chosen values back into the held PrintVector only when OK was pressed, and
' Execute returns that outcome. Callers read the edited values from PrintFormat afterwards.
Imports Dallaza.Instruments

Public Class FVectorParams
    Inherits Dallaza.FormSimpleDialog

    Private Const DTXT_PRN_FPARAMS As String = "Print formats settings"
    Private Const DTXT_PRN_PRINTER As String = "Printer"
    Private Const DTXT_CHARSET As String = "Character set"
    Private Const DTXT_PRN_NO_VARDATA As String = "No variable data management"
    Private Const DTXT_PRN_TERMINATOR As String = "Print terminator"
    Private Const DTXT_PRN_NOTERMINATOR As String = "None"

    Private mPrintFormat As PrintVector
    Private mOk As Boolean

    Public Sub New(ByVal pv As PrintVector)
        MyBase.New(FMain.Dictionary.Language, False)
        InitializeComponent()
        mPrintFormat = pv
    End Sub

    Public ReadOnly Property PrintFormat() As PrintVector
        Get
            Return mPrintFormat
        End Get
    End Property

    ''' <summary>
    ''' The "GENERIC" entry is added after the installed printers, so it is always the last item in
    ''' the printer box.
    ''' </summary>
    Private Sub FVectorParams_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadLanguageTexts()

        cboPrinter.Items.Clear()
        Dim sp As String
        Dim prns() As String = Printer.GetPrinters
        For Each sp In prns
            cboPrinter.Items.Add(sp)
        Next
        cboPrinter.Items.Add("GENERIC")

        cboLanguage.Items.Clear()
        Dim pr As Printer.GenericPrinter
        Dim prnz() As Printer.GenericPrinter = Printer.GetGenericPrinters
        For Each pr In prnz
            cboLanguage.Items.Add(pr)
        Next

        Dim i As Integer
        ' A stored printer is treated as generic when it starts with GENERIC. The whole
        ' upper-cased value is then looked up by name among the generic printers, and the first
        ' language is used when there is no match. Any other printer shows upper-cased, with the
        ' language box disabled.
        If mPrintFormat.Printer.Trim.ToUpper(Globalization.CultureInfo.InvariantCulture).StartsWith("GENERIC") Then
            cboPrinter.Text = "GENERIC"
            Dim sprn As String = mPrintFormat.Printer.Trim.ToUpper(Globalization.CultureInfo.InvariantCulture)
            cboLanguage.Enabled = True
            i = SetSelectedPriner(sprn)
            If i < 0 Then
                cboLanguage.SelectedIndex = 0
            Else
                cboLanguage.SelectedIndex = i
            End If
            cboLanguage.Enabled = True
        Else
            cboPrinter.Text = mPrintFormat.Printer.ToUpper(Globalization.CultureInfo.InvariantCulture)
            cboLanguage.SelectedIndex = 0
            cboLanguage.Enabled = False
        End If

        cboTerminator.Items.Clear()
        cboTerminator.Items.Add("CRLF")
        cboTerminator.Items.Add("CR")
        cboTerminator.Items.Add("LF")
        cboTerminator.Items.Add(FMain.Dictionary.GetText("TXT_PRN_NOTERMINATOR", DTXT_PRN_NOTERMINATOR))
        ' "NONE" is mapped straight to index 3 because that item shows localized text, which
        ' cannot be compared with the stored value. Other values are compared with CRLF, CR and
        ' LF, ignoring case, and an unknown value falls back to CRLF.
        If mPrintFormat.Term.ToUpper(Globalization.CultureInfo.InvariantCulture) = "NONE" Then
            cboTerminator.SelectedIndex = 3
        Else
            Dim found As Boolean = False
            For i = 0 To cboTerminator.Items.Count - 1
                If cboTerminator.Items(i).ToString.ToUpper(Globalization.CultureInfo.InvariantCulture) = mPrintFormat.Term.ToUpper(Globalization.CultureInfo.InvariantCulture) Then
                    cboTerminator.SelectedIndex = i
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                cboTerminator.SelectedIndex = 0
            End If
        End If

        chkRaw.Checked = mPrintFormat.Raw

    End Sub

    ''' <summary>
    ''' Each GetText call passes a dictionary key together with the English text used as its
    ''' default.
    ''' </summary>
    Private Sub LoadLanguageTexts()
        Me.Text = FMain.Dictionary.GetText("TXT_PRN_FPARAMS", DTXT_PRN_FPARAMS)
        lblPrinter.Text = FMain.Dictionary.GetText("TXT_PRN_PRINTER", DTXT_PRN_PRINTER)
        lblCharset.Text = FMain.Dictionary.GetText("TXT_CHARSET", DTXT_CHARSET)
        chkRaw.Text = FMain.Dictionary.GetText("TXT_PRN_NO_VARDATA", DTXT_PRN_NO_VARDATA)
        lblTerm.Text = FMain.Dictionary.GetText("TXT_PRN_TERMINATOR", DTXT_PRN_TERMINATOR)
    End Sub

    ''' <summary>
    ''' Returns the index of the first generic printer whose Name matches sprn, ignoring case, or -1
    ''' when none matches.
    ''' </summary>
    Private Function SetSelectedPriner(ByVal sprn As String) As Integer
        Dim i As Integer = 0
        Dim ret As Integer = -1
        For Each pr As Printer.GenericPrinter In cboLanguage.Items
            If pr.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) = sprn.ToUpper(Globalization.CultureInfo.InvariantCulture) Then
                ret = i
                Exit For
            End If
            i += 1
        Next
        Return ret
    End Function

    ''' <summary>
    ''' mOk is reset before the dialog opens, so closing it any way other than through the OK path
    ''' returns False.
    ''' </summary>
    Public Function Execute() As Boolean
        mOk = False
        Me.ShowDialog()
        Return mOk
    End Function

    ''' <summary>
    ''' Values are written back only when OK was pressed. For a generic printer, the stored value is
    ''' the selected language's Name in upper case.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is cmdOk Then
            mOk = True
            If cboPrinter.Text.Trim.ToUpper(Globalization.CultureInfo.InvariantCulture) = "GENERIC" Then
                mPrintFormat.Printer = CType(cboLanguage.SelectedItem, Printer.GenericPrinter).Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
            Else
                mPrintFormat.Printer = cboPrinter.Text
            End If
            ' Choosing the last item, the localized "None", stores the fixed value "NONE" that the
            ' load code recognizes. Any other choice stores its own text, such as "CR".
            mPrintFormat.Term = CStr(IIf(cboTerminator.SelectedIndex < cboTerminator.Items.Count - 1, cboTerminator.Text, "NONE"))
            mPrintFormat.Raw = chkRaw.Checked

        Else
            mOk = False
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' The language box is needed only for the GENERIC entry, so it is enabled only while that
    ''' entry is chosen.
    ''' </summary>
    Private Sub cboPrinter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPrinter.SelectedIndexChanged
        If cboPrinter.Text.Trim.ToUpper(Globalization.CultureInfo.InvariantCulture) = "GENERIC" Then
            cboLanguage.Enabled = True
        Else
            cboLanguage.Enabled = False
        End If
    End Sub
End Class
