' Lets the user choose an installed printer or a generic output, with a character set for the
' generic case and a line terminator. On load, each caption is fetched from FMain.Dictionary by
' key, with an English constant as the fallback. The printer list gets the installed printers plus
' a trailing "GENERIC" entry, and the terminator is preset from the saved configuration. Selection
' shows the form modally and returns the OK flag that OnAccepted sets. Once it returns, Printer,
' Language and Terminator read the chosen combo texts.
Imports System.ComponentModel
Imports Dallaza

Public Class FPrintSelection
    Inherits FormSimpleDialog

    Private Const DTXT_PRINTER_SELECTION As String = "Printer selection"
    Private Const DTXT_SELECT_PRINTER As String = "Select which of the following printers|associate to the received print formats."
    Private Const DTXT_PRN_PRINTER As String = "Printer"
    Private Const DTXT_LANGUAGE As String = "Language"
    Private Const DTXT_PRN_TERMINATOR As String = "Print terminator"
    Private Const DTXT_PRN_NOTERMINATOR As String = "None"
    Private Const DTXT_CHARSET As String = "Character set"

    Private mOk As Boolean

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub FPrintSelection_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim item As String
        Dim language As BelmeTix.Printer.GenericPrinter
        Dim terminator As String

        Me.Text = FMain.Dictionary.GetText("TXT_PRINTER_SELECTION", DTXT_PRINTER_SELECTION)
        lblTitle.Text = FMain.Dictionary.GetText("TXT_SELECT_PRINTER", DTXT_SELECT_PRINTER)
        lblPrinter.Text = FMain.Dictionary.GetText("TXT_PRN_PRINTER", DTXT_PRN_PRINTER)
        lblLanguage.Text = FMain.Dictionary.GetText("TXT_CHARSET", DTXT_CHARSET)
        lblTerm.Text = FMain.Dictionary.GetText("TXT_PRN_TERMINATOR", DTXT_PRN_TERMINATOR)
        cboPrinter.Items.Clear()
        For Each item In BelmeTix.Printer.GetPrinters()
            cboPrinter.Items.Add(item)
        Next
        ' "GENERIC" goes last, so index 0 selects the first installed printer, or "GENERIC" when
        ' none are installed.
        cboPrinter.Items.Add("GENERIC")
        cboPrinter.SelectedIndex = 0
        cboLanguage.Items.Clear()
        For Each language In BelmeTix.Printer.GetGenericPrinters()
            cboLanguage.Items.Add(language)
        Next
        cboLanguage.SelectedIndex = 0
        ' Selecting index 0 above already raised SelectedIndexChanged, so this repeats the enable
        ' test now that the language list is filled. The invariant uppercase makes the match
        ' ignore case.
        cboLanguage.Enabled = (cboPrinter.Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "GENERIC")
        cboTerminator.Items.Clear()
        cboTerminator.Items.Add("CRLF")
        cboTerminator.Items.Add("CR")
        cboTerminator.Items.Add("LF")
        cboTerminator.Items.Add(FMain.Dictionary.GetText("TXT_PRN_NOTERMINATOR", DTXT_PRN_NOTERMINATOR))
        ' The saved terminator string is assigned as the combo text rather than picked by index,
        ' so it has to match one of the four entries to show as selected.
        terminator = Configuration.DeSerializeConfiguration().Terminator
        cboTerminator.Text = terminator
    End Sub

    Private Sub cboPrinter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboPrinter.SelectedIndexChanged
        If cboPrinter.Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "GENERIC" Then
            cboLanguage.Enabled = True
        Else
            cboLanguage.Enabled = False
        End If
    End Sub

    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is cmdOk Then
            mOk = True
        Else
            mOk = False
        End If
    End Sub

    ''' <summary>
    ''' The dialog is shown modally and owned by the parent. The result is only known after it
    ''' closes, when OnAccepted has set mOk.
    ''' </summary>
    Public Function Selection(ByVal parent As Form) As Boolean
        Me.ShowDialog(parent)
        Return mOk
    End Function

    Public Function Printer() As String

        If cboPrinter.Text.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "GENERIC" Then
            ' For the generic entry, the character set is appended after a space. A language shown
            ' as "ABC" gives "GENERIC ABC", while any other printer returns its own name
            ' unchanged.
            Return "GENERIC " & cboLanguage.Text
        Else
            Return cboPrinter.Text
        End If

    End Function
    Public Function Language() As String
        Return cboLanguage.Text
    End Function
    Public Function Terminator() As String
        Return cboTerminator.Text
    End Function

End Class
