' Shows a two-tab list of printer macros and character codes for the list view, and reports which
' row the user clicks. Init must run first: it stores the scale and printer, builds an optional
' 256-entry table of printer-rendered characters, localises the captions and fills the macro tab,
' then sets bInitiated so later tab changes reload the list through LoadTable. FilterMacros
' refills the macro tab with matching names only. A click raises SelectedMacro with the first
' column of the chosen row.
#Region "Imports"

Imports Dallaza.Instruments.Scales

#End Region

Public Class UTable
    Inherits System.Windows.Forms.UserControl

#Region "Local variables"

    Private mScale As Scale
    Private mPrinterName As String
    Private mCharacters() As String
    Event SelectedMacro(ByVal Value As String)
    Private bInitiated As Boolean
    Private Const DTXT_PRN_MACRO_MACROS As String = "Macros"
    Private Const DTXT_PRN_MACRO_ASCII As String = "Ascii"
    Private Const DTXT_PRN_MACRO_SPECMACROS As String = "Special macros"
    Private Const DTXT_MACRO_CODE As String = "Code"
    Private Const DTXT_DB_NAME As String = "Name"
    Private Const DTXT_PRN_PREVIEW As String = "Preview"

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

#Region "Initialization"

    Public Sub Init(ByVal m_Scale As Scale, ByVal printername As String)

        mScale = m_Scale
        mPrinterName = printername

        ' With no printer name, mCharacters stays unallocated and the ASCII tab falls back to ChrW
        ' of each code.
        If mPrinterName <> "" Then

            Dim prn As New Printer(mPrinterName)

            For i As Integer = 0 To 255

                Dim s As String = prn.ViewString(CStr(ChrW(i)))
                ' The array grows by one slot per pass, so it ends with 256 entries indexed by
                ' character code, e.g. mCharacters(65) holds the printer's view of code 65.
                ReDim Preserve mCharacters(i)
                mCharacters(i) = s

            Next

        End If

        LoadLanguage()

        Call LoadTable(0)

        bInitiated = True

        ' Delete Special Macros tab
        Tab.TabPages.Remove(tbpSpecMacros)

        Me.Show()

    End Sub

#End Region

#Region "Macros"

    ''' <summary>
    ''' Index follows the tab order: 0 for macros, 1 for the 256 character codes; any other index
    ''' leaves the list empty.
    ''' </summary>
    Private Sub LoadTable(ByVal Index As Integer)

        lstPreview.Items.Clear()

        Select Case Index
            Case 0
                If mScale IsNot Nothing Then

                    ' Macros are reloaded from the scale on every call, so the list reflects its
                    ' current state rather than a cached copy.
                    mScale.LoadMacros()

                    For Each t_Macro As Macro In mScale.Macros

                        ' add
                        Dim item As ListViewItem = lstPreview.Items.Add(t_Macro.ID.ToString())
                        item.SubItems.Add(t_Macro.Name)
                        item.SubItems.Add(t_Macro.Preview)

                    Next

                End If
            Case 1
                lstPreview.BeginUpdate()
                For i As Integer = 0 To 255
                    Dim item As ListViewItem = lstPreview.Items.Add(i.ToString)
                    ' The empty name column keeps the preview text in the third column, under the
                    ' Preview header.
                    item.SubItems.Add("")
                    If mPrinterName <> "" Then
                        item.SubItems.Add(mCharacters(i))
                    Else
                        item.SubItems.Add(CStr(ChrW(i)))
                    End If
                Next
                lstPreview.EndUpdate()
                lstPreview.Refresh()
        End Select

    End Sub

    Public Sub FilterMacros(ByVal search_text As String)

        ' Switching tabs fires Tab_SelectedIndexChanged, which may fill the full macro list; the
        ' Clear below discards that before filtering.
        If Tab.SelectedIndex <> 0 Then Tab.SelectedIndex = 0

        lstPreview.Items.Clear()

        If mScale Is Nothing Then Exit Sub

        lstPreview.BeginUpdate()

        mScale.LoadMacros()

        For Each t_Macro As Macro In mScale.Macros

            ' InStr gives a 1-based position or 0 when absent, so "cod" matches "Barcode" (found
            ' at 4); an empty search keeps every macro.
            If InStr(t_Macro.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture), _
                    search_text.ToUpper(System.Globalization.CultureInfo.InvariantCulture)) > 0 _
                    OrElse search_text = "" Then

                ' add
                Dim item As ListViewItem = lstPreview.Items.Add(t_Macro.ID.ToString)
                item.SubItems.Add(t_Macro.Name)
                item.SubItems.Add(t_Macro.Preview)

            End If

        Next

        lstPreview.EndUpdate()
        lstPreview.Refresh()

    End Sub

#End Region

#Region "Events"

    Private Sub Tab_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tab.SelectedIndexChanged
        ' Until Init finishes, tab changes do not try to load from a missing scale or character
        ' table.
        If bInitiated Then
            Call LoadTable(Tab.SelectedIndex)
        End If

    End Sub

    Private Sub lstPreview_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstPreview.DoubleClick

    End Sub

    Private Sub LoadLanguage()

        ' Each caption is looked up by key, with the English constant passed alongside it.
        tbpMacros.Text = FMain.Dictionary.GetText("TXT_PRN_MACRO_MACROS", DTXT_PRN_MACRO_MACROS)
        tbpAscii.Text = FMain.Dictionary.GetText("TXT_PRN_MACRO_ASCII", DTXT_PRN_MACRO_ASCII)
        tbpSpecMacros.Text = FMain.Dictionary.GetText("TXT_PRN_MACRO_SPECMACROS", DTXT_PRN_MACRO_SPECMACROS)

        ColumnHeader1.Text = FMain.Dictionary.GetText("TXT_MACRO_CODE", DTXT_MACRO_CODE)
        ColumnHeader2.Text = FMain.Dictionary.GetText("TXT_DB_NAME", DTXT_DB_NAME)
        ColumnHeader3.Text = FMain.Dictionary.GetText("TXT_PRN_PREVIEW", DTXT_PRN_PREVIEW)

    End Sub

    Private Sub lstPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstPreview.Click

        ' On the macro tab this is the macro ID; on the ASCII tab it is the character code.
        If lstPreview.SelectedItems.Count > 0 Then RaiseEvent SelectedMacro(lstPreview.SelectedItems(0).Text)

    End Sub

#End Region

End Class
