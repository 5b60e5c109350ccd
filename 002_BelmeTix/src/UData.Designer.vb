Partial Class UData
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents btnInsertDisplay As System.Windows.Forms.Button
    Friend WithEvents lblDisplayHelp As System.Windows.Forms.Label
    Friend WithEvents btnFindDisplay As System.Windows.Forms.Button
    Friend WithEvents txtSearchDisplay As System.Windows.Forms.TextBox
    Friend WithEvents lblSearchDisplay As System.Windows.Forms.Label
    Friend WithEvents lstDisplayFormat As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents tabAscii As System.Windows.Forms.TabPage
    Friend WithEvents btnNextAsciiPage As System.Windows.Forms.Button
    Friend WithEvents btnPrevAsciiPage As System.Windows.Forms.Button
    Friend WithEvents btnInsertAscii As System.Windows.Forms.Button
    Friend WithEvents lstAscii As System.Windows.Forms.ListView
    Friend WithEvents colChar As System.Windows.Forms.ColumnHeader
    Friend WithEvents colDecValue As System.Windows.Forms.ColumnHeader
    Friend WithEvents colHex As System.Windows.Forms.ColumnHeader
    Friend WithEvents tabPrinter As System.Windows.Forms.TabPage
    Friend WithEvents grpPrinterFeatures As System.Windows.Forms.GroupBox
    Friend WithEvents chkLF As System.Windows.Forms.CheckBox
    Friend WithEvents chkCR As System.Windows.Forms.CheckBox
    Friend WithEvents cboPrinterColumns As System.Windows.Forms.ComboBox
    Friend WithEvents lblInch As System.Windows.Forms.Label
    Friend WithEvents txtPaperWidthValueInch As System.Windows.Forms.TextBox
    Friend WithEvents lblmm As System.Windows.Forms.Label
    Friend WithEvents txtPaperWidthValuemm As System.Windows.Forms.TextBox
    Friend WithEvents txtDpiValue As System.Windows.Forms.TextBox
    Friend WithEvents lblNewLineChars As System.Windows.Forms.Label
    Friend WithEvents lblColumns As System.Windows.Forms.Label
    Friend WithEvents lblPaperWidth As System.Windows.Forms.Label
    Friend WithEvents lblDPI As System.Windows.Forms.Label
    Friend WithEvents btnInsertCommand As System.Windows.Forms.Button
    Friend WithEvents lstPrinterCommands As System.Windows.Forms.ListView
    Friend WithEvents colCommands As System.Windows.Forms.ColumnHeader
    Friend WithEvents colFormat As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblSelectedPrinter As System.Windows.Forms.Label
    Friend WithEvents tabBasic As System.Windows.Forms.TabPage
    Friend WithEvents chkBasicFilter As System.Windows.Forms.CheckBox
    Friend WithEvents txtBasicFilter As System.Windows.Forms.TextBox
    Friend WithEvents wbrBasicHelp As System.Windows.Forms.WebBrowser
    Friend WithEvents btnInsertBasic As System.Windows.Forms.Button
    Friend WithEvents lblBasicHelp As System.Windows.Forms.Label
    Friend WithEvents lstBasic As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents TVData As System.Windows.Forms.TreeView
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents scPrint As System.Windows.Forms.SplitContainer
    Friend WithEvents SciEditor As ScintillaNET.Scintilla
    Friend WithEvents RTFData As BelmeTix.RTFBox
    Friend WithEvents lblPreview As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnCloseEditFormat As System.Windows.Forms.Button

End Class
