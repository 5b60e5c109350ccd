''' <summary>
''' Looks for the instrument on a serial port: wakes up each address in turn and asks it for its
''' hardware info. It closes with DialogResult.OK once an instrument answered, its address in
''' InstrumentAddressFormatted; Cancel stops the search.
''' </summary>
Public Class ScanForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents lbl_ScanAddress As System.Windows.Forms.Label
    Friend WithEvents prb_Scan As System.Windows.Forms.ProgressBar
    Friend WithEvents but_Cancel As System.Windows.Forms.Button

    Private ReadOnly m_PortName As String
    Private ReadOnly m_BaudRate As Integer
    Private ReadOnly m_AddressCount As Integer
    Private ReadOnly m_Config As CaToolConfig
    Private ReadOnly m_Translate As GetTranslatedTextDelegate
    ''' <summary>
    ''' Set by Cancel or by closing the form, and checked before each address, so the scan stops
    ''' before the next address is tried.
    ''' </summary>
    Private m_IsCancelled As Boolean
    Private m_InstrumentAddressFormatted As String = ""

    Public Sub New(ByVal PortName As String, ByVal BaudRate As Integer, ByVal AddressCount As Integer, ByVal Config As CaToolConfig, ByVal Translate As GetTranslatedTextDelegate)
        InitializeComponent()
        m_PortName = PortName
        m_BaudRate = BaudRate
        m_AddressCount = AddressCount
        m_Config = Config
        m_Translate = Translate
        ' The bar's Value runs from 1 to AddressCount, so it is full at the last address.
        prb_Scan.Maximum = AddressCount
    End Sub

    Private Sub InitializeComponent()
        Me.lbl_ScanAddress = New System.Windows.Forms.Label()
        Me.prb_Scan = New System.Windows.Forms.ProgressBar()
        Me.but_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.lbl_ScanAddress.Location = New System.Drawing.Point(12, 12)
        Me.lbl_ScanAddress.Name = "lbl_ScanAddress"
        Me.lbl_ScanAddress.Size = New System.Drawing.Size(236, 18)
        Me.lbl_ScanAddress.Tag = "_Scanning"
        Me.lbl_ScanAddress.Text = "_Scanning"
        Me.prb_Scan.Location = New System.Drawing.Point(12, 34)
        Me.prb_Scan.Name = "prb_Scan"
        Me.prb_Scan.Size = New System.Drawing.Size(236, 18)
        Me.but_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.but_Cancel.Location = New System.Drawing.Point(180, 60)
        Me.but_Cancel.Name = "but_Cancel"
        Me.but_Cancel.Size = New System.Drawing.Size(68, 26)
        Me.but_Cancel.Tag = "_Cancel"
        Me.but_Cancel.Text = "_Cancel"
        Me.CancelButton = Me.but_Cancel
        Me.ClientSize = New System.Drawing.Size(260, 96)
        Me.Controls.Add(Me.lbl_ScanAddress)
        Me.Controls.Add(Me.prb_Scan)
        Me.Controls.Add(Me.but_Cancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ScanForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Tag = "_Scan"
        Me.Text = "_Scan"
        Me.ResumeLayout(False)
    End Sub

    Public ReadOnly Property InstrumentAddressFormatted() As String
        Get
            Return m_InstrumentAddressFormatted
        End Get
    End Property

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles but_Cancel.Click
        m_IsCancelled = True
    End Sub

    Private Sub ScanForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        m_IsCancelled = True
    End Sub

    ''' <summary>
    ''' The scan runs on the UI thread. Pumping messages while waiting lets Cancel_Click and
    ''' FormClosing run between steps.
    ''' </summary>
    Private Sub ScanForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        Dim Connection As New W06RJE()
        Dim IsFound As Boolean = False
        If Connection.Open(m_PortName, m_BaudRate) Then
            For Address As Integer = 1 To m_AddressCount
                If m_IsCancelled Then Exit For
                ' Addresses are two-digit text, for example 7 becomes "07". This form is used both
                ' for activation and for the reported address.
                Dim Formatted As String = Address.ToString("00")
                lbl_ScanAddress.Text = m_Translate("_Scanning") & " " & Formatted
                prb_Scan.Value = Address
                Connection.ActivateProtocol(Formatted)
                While Connection.IsActivating
                    System.Threading.Thread.Sleep(10)
                    My.Application.DoEvents()
                End While
                If Connection.TxAndWaitOk("HWINFO?") Then
                    m_InstrumentAddressFormatted = Formatted
                    IsFound = True
                    Exit For
                End If
            Next
            ' The port is closed whether or not an instrument answered.
            Connection.Close(True)
        End If
        ' After a cancel, no result is set here, because the Cancel button's own DialogResult
        ' closes the form. A port that fails to open ends in Cancel.
        If Not m_IsCancelled Then
            DialogResult = If(IsFound, DialogResult.OK, DialogResult.Cancel)
        End If
    End Sub

End Class
