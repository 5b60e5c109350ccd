''' <summary>
''' The layout of the form (its designer code): every declared control, with the translation keys
''' in the Tags, the fixed combo items, the timers and the sixteen channel rows of pnl_EquChannels.
''' </summary>
Partial Class CaToolForm

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CaToolForm))
        Me.gbx_CommParms = New System.Windows.Forms.GroupBox()
        Me.lbl_ComPort = New System.Windows.Forms.Label()
        Me.ComboSerialPorts = New CalibrationTool.ComboBoxForSerialPorts()
        Me.lbl_BaudRate = New System.Windows.Forms.Label()
        Me.ComboBaudRate = New System.Windows.Forms.ComboBox()
        Me.lbl_InstrumentAddress = New System.Windows.Forms.Label()
        Me.cbx_InstrumentAddress = New System.Windows.Forms.ComboBox()
        Me.ckb_Connect = New System.Windows.Forms.CheckBox()
        Me.pcb_Led = New System.Windows.Forms.PictureBox()
        Me.but_Scan = New System.Windows.Forms.Button()
        Me.ckb_OldPacketID = New System.Windows.Forms.CheckBox()
        Me.gbx_ActivePlatform = New System.Windows.Forms.GroupBox()
        Me.txb_Display = New System.Windows.Forms.TextBox()
        Me.lbl_SelectPlatform = New System.Windows.Forms.Label()
        Me.cbx_PlatformSelect = New System.Windows.Forms.ComboBox()
        Me.lbl_DisplayChannel = New System.Windows.Forms.Label()
        Me.cbx_DisplayChannel = New System.Windows.Forms.ComboBox()
        Me.lbl_DisplayUnits = New System.Windows.Forms.Label()
        Me.cbx_DisplayUnit = New System.Windows.Forms.ComboBox()
        Me.pcb_LedCalibrated = New System.Windows.Forms.PictureBox()
        Me.lbl_CalibratedPlatform = New System.Windows.Forms.Label()
        Me.pcb_LedMotion = New System.Windows.Forms.PictureBox()
        Me.lbl_Motion = New System.Windows.Forms.Label()
        Me.pcb_LedZero = New System.Windows.Forms.PictureBox()
        Me.lbl_Zero = New System.Windows.Forms.Label()
        Me.pcb_LedOverload = New System.Windows.Forms.PictureBox()
        Me.lbl_Overload = New System.Windows.Forms.Label()
        Me.pcb_LedError = New System.Windows.Forms.PictureBox()
        Me.lbl_Error = New System.Windows.Forms.Label()
        Me.lbl_ErrorChannelNo = New System.Windows.Forms.Label()
        Me.lbl_ChannelNo = New System.Windows.Forms.Label()
        Me.tbc_Pages = New System.Windows.Forms.TabControl()
        Me.tbp_Settings = New System.Windows.Forms.TabPage()
        Me.tbp_Calibration = New System.Windows.Forms.TabPage()
        Me.tbp_Equalization = New System.Windows.Forms.TabPage()
        Me.gbx_Instrument = New System.Windows.Forms.GroupBox()
        Me.lbl_HardwareID = New System.Windows.Forms.Label()
        Me.lbl_HardwareID_Value = New System.Windows.Forms.Label()
        Me.lbl_SerialNumber = New System.Windows.Forms.Label()
        Me.lbl_SerialNumber_Value = New System.Windows.Forms.Label()
        Me.lbl_ApplicationVer = New System.Windows.Forms.Label()
        Me.lbl_ApplicationVer_Value = New System.Windows.Forms.Label()
        Me.lbl_NumberOfPlatforms = New System.Windows.Forms.Label()
        Me.cbx_PlatformCount = New System.Windows.Forms.ComboBox()
        Me.gbx_Settings = New System.Windows.Forms.GroupBox()
        Me.lbl_DigitalCellBrand = New System.Windows.Forms.Label()
        Me.cbx_DigitalCellBrand = New System.Windows.Forms.ComboBox()
        Me.lbl_UserZoneG = New System.Windows.Forms.Label()
        Me.txb_UseZoneG = New System.Windows.Forms.TextBox()
        Me.lbl_CalZoneG = New System.Windows.Forms.Label()
        Me.txb_CalZoneG = New System.Windows.Forms.TextBox()
        Me.gbx_Platform = New System.Windows.Forms.GroupBox()
        Me.lbl_PlatformType = New System.Windows.Forms.Label()
        Me.cbx_PlatformType = New System.Windows.Forms.ComboBox()
        Me.lbl_NumberOfChannels = New System.Windows.Forms.Label()
        Me.cbx_ChannelCount = New System.Windows.Forms.ComboBox()
        Me.lbl_WeightUnit = New System.Windows.Forms.Label()
        Me.cbx_WeightUnit = New System.Windows.Forms.ComboBox()
        Me.lbl_DecimalDigits = New System.Windows.Forms.Label()
        Me.cbx_DecimalDigits = New System.Windows.Forms.ComboBox()
        Me.lbl_Filter = New System.Windows.Forms.Label()
        Me.cbx_Filter = New System.Windows.Forms.ComboBox()
        Me.gbx_Ranges = New System.Windows.Forms.GroupBox()
        Me.lbl_MultiRange = New System.Windows.Forms.Label()
        Me.cbx_MultiRange = New System.Windows.Forms.ComboBox()
        Me.lbl_NumRanges = New System.Windows.Forms.Label()
        Me.cbx_RangeCount = New System.Windows.Forms.ComboBox()
        Me.lbl_Range = New System.Windows.Forms.Label()
        Me.lbl_Div = New System.Windows.Forms.Label()
        Me.lbl_Range1 = New System.Windows.Forms.Label()
        Me.txb_Range1 = New System.Windows.Forms.TextBox()
        Me.cbx_Div1 = New System.Windows.Forms.ComboBox()
        Me.lbl_Range2 = New System.Windows.Forms.Label()
        Me.txb_Range2 = New System.Windows.Forms.TextBox()
        Me.cbx_Div2 = New System.Windows.Forms.ComboBox()
        Me.lbl_Range3 = New System.Windows.Forms.Label()
        Me.txb_Range3 = New System.Windows.Forms.TextBox()
        Me.cbx_Div3 = New System.Windows.Forms.ComboBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.but_Receive = New System.Windows.Forms.Button()
        Me.but_Transmit = New System.Windows.Forms.Button()
        Me.but_SaveOnInstrument = New System.Windows.Forms.Button()
        Me.but_Default = New System.Windows.Forms.Button()
        Me.gbx_Calibration = New System.Windows.Forms.GroupBox()
        Me.lbl_CalPointCount = New System.Windows.Forms.Label()
        Me.cbx_CalPointCount = New System.Windows.Forms.ComboBox()
        Me.lbl_CalSampleLoad = New System.Windows.Forms.Label()
        Me.lbl_CalAdcPoints = New System.Windows.Forms.Label()
        Me.lbl_CalPointsMvv = New System.Windows.Forms.Label()
        Me.lbl_CalSampleLoad_0 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt0 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt0 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_0 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_0 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_0 = New System.Windows.Forms.TextBox()
        Me.lbl_CalSampleLoad_1 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt1 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt1 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_1 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_1 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_1 = New System.Windows.Forms.TextBox()
        Me.lbl_CalSampleLoad_2 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt2 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt2 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_2 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_2 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_2 = New System.Windows.Forms.TextBox()
        Me.lbl_CalSampleLoad_3 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt3 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt3 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_3 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_3 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_3 = New System.Windows.Forms.TextBox()
        Me.lbl_CalSampleLoad_4 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt4 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt4 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_4 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_4 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_4 = New System.Windows.Forms.TextBox()
        Me.lbl_CalSampleLoad_5 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt5 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt5 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_5 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_5 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_5 = New System.Windows.Forms.TextBox()
        Me.lbl_CalSampleLoad_6 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt6 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt6 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_6 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_6 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_6 = New System.Windows.Forms.TextBox()
        Me.lbl_CalSampleLoad_7 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt7 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt7 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_7 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_7 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_7 = New System.Windows.Forms.TextBox()
        Me.lbl_CalSampleLoad_8 = New System.Windows.Forms.Label()
        Me.txb_SampleCalPt8 = New System.Windows.Forms.TextBox()
        Me.lbl_CheckCalPt8 = New System.Windows.Forms.Label()
        Me.lbl_CalPoint_8 = New System.Windows.Forms.Label()
        Me.txb_CalPtConvVal_8 = New System.Windows.Forms.TextBox()
        Me.txb_CalPtMvVal_8 = New System.Windows.Forms.TextBox()
        Me.lbl_ArrowCalPt = New System.Windows.Forms.Label()
        Me.lbl_CalErrorMark = New System.Windows.Forms.Label()
        Me.but_CalStart = New System.Windows.Forms.Button()
        Me.but_CalZero = New System.Windows.Forms.Button()
        Me.but_CalCapture = New System.Windows.Forms.Button()
        Me.but_CalBack = New System.Windows.Forms.Button()
        Me.but_CalAbort = New System.Windows.Forms.Button()
        Me.but_CalNewZero = New System.Windows.Forms.Button()
        Me.ckb_LiveUpdate = New System.Windows.Forms.CheckBox()
        Me.lbl_FilterCal = New System.Windows.Forms.Label()
        Me.cbx_FilterCal = New System.Windows.Forms.ComboBox()
        Me.lbl_EquChannel = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints = New System.Windows.Forms.Label()
        Me.lbl_EquCoefficient = New System.Windows.Forms.Label()
        Me.pnl_EquChannels = New System.Windows.Forms.Panel()
        Me.lbl_EquCh1 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu1 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_1 = New System.Windows.Forms.Label()
        Me.lbl_Coeff1 = New System.Windows.Forms.Label()
        Me.lbl_EquCh2 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu2 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_2 = New System.Windows.Forms.Label()
        Me.lbl_Coeff2 = New System.Windows.Forms.Label()
        Me.lbl_EquCh3 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu3 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_3 = New System.Windows.Forms.Label()
        Me.lbl_Coeff3 = New System.Windows.Forms.Label()
        Me.lbl_EquCh4 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu4 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_4 = New System.Windows.Forms.Label()
        Me.lbl_Coeff4 = New System.Windows.Forms.Label()
        Me.lbl_EquCh5 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu5 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_5 = New System.Windows.Forms.Label()
        Me.lbl_Coeff5 = New System.Windows.Forms.Label()
        Me.lbl_EquCh6 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu6 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_6 = New System.Windows.Forms.Label()
        Me.lbl_Coeff6 = New System.Windows.Forms.Label()
        Me.lbl_EquCh7 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu7 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_7 = New System.Windows.Forms.Label()
        Me.lbl_Coeff7 = New System.Windows.Forms.Label()
        Me.lbl_EquCh8 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu8 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_8 = New System.Windows.Forms.Label()
        Me.lbl_Coeff8 = New System.Windows.Forms.Label()
        Me.lbl_EquCh9 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu9 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_9 = New System.Windows.Forms.Label()
        Me.lbl_Coeff9 = New System.Windows.Forms.Label()
        Me.lbl_EquCh10 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu10 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_10 = New System.Windows.Forms.Label()
        Me.lbl_Coeff10 = New System.Windows.Forms.Label()
        Me.lbl_EquCh11 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu11 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_11 = New System.Windows.Forms.Label()
        Me.lbl_Coeff11 = New System.Windows.Forms.Label()
        Me.lbl_EquCh12 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu12 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_12 = New System.Windows.Forms.Label()
        Me.lbl_Coeff12 = New System.Windows.Forms.Label()
        Me.lbl_EquCh13 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu13 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_13 = New System.Windows.Forms.Label()
        Me.lbl_Coeff13 = New System.Windows.Forms.Label()
        Me.lbl_EquCh14 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu14 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_14 = New System.Windows.Forms.Label()
        Me.lbl_Coeff14 = New System.Windows.Forms.Label()
        Me.lbl_EquCh15 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu15 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_15 = New System.Windows.Forms.Label()
        Me.lbl_Coeff15 = New System.Windows.Forms.Label()
        Me.lbl_EquCh16 = New System.Windows.Forms.Label()
        Me.lbl_CheckEqu16 = New System.Windows.Forms.Label()
        Me.lbl_EquAdcPoints_16 = New System.Windows.Forms.Label()
        Me.lbl_Coeff16 = New System.Windows.Forms.Label()
        Me.lbl_EquArrow = New System.Windows.Forms.Label()
        Me.lbl_EquErrorMark = New System.Windows.Forms.Label()
        Me.but_EquStart = New System.Windows.Forms.Button()
        Me.but_EquZero = New System.Windows.Forms.Button()
        Me.but_EquCapture = New System.Windows.Forms.Button()
        Me.but_EquAbort = New System.Windows.Forms.Button()
        Me.but_EquBackToZero = New System.Windows.Forms.Button()
        Me.lbl_FilterEqu = New System.Windows.Forms.Label()
        Me.cbx_FilterEqu = New System.Windows.Forms.ComboBox()
        Me.pnl_Message = New System.Windows.Forms.Panel()
        Me.txb_Message = New System.Windows.Forms.TextBox()
        Me.but_Tongue = New System.Windows.Forms.Button()
        Me.but_ExportXml = New System.Windows.Forms.Button()
        Me.but_ImportXml = New System.Windows.Forms.Button()
        Me.but_Exit = New System.Windows.Forms.Button()
        Me.pan_CompanyLogo = New System.Windows.Forms.Panel()
        Me.pcb_CompanyLogo = New System.Windows.Forms.PictureBox()
        Me.pbx_Legal = New System.Windows.Forms.PictureBox()
        Me.tmr_Tick = New System.Windows.Forms.Timer(Me.components)
        Me.tmr_MsgBlink = New System.Windows.Forms.Timer(Me.components)
        Me.tmr_MsgRestore = New System.Windows.Forms.Timer(Me.components)
        Me.HelpProvider1 = New System.Windows.Forms.HelpProvider()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.gbx_CommParms.SuspendLayout()
        Me.gbx_ActivePlatform.SuspendLayout()
        Me.tbc_Pages.SuspendLayout()
        Me.tbp_Settings.SuspendLayout()
        Me.tbp_Calibration.SuspendLayout()
        Me.tbp_Equalization.SuspendLayout()
        Me.gbx_Instrument.SuspendLayout()
        Me.gbx_Settings.SuspendLayout()
        Me.gbx_Platform.SuspendLayout()
        Me.gbx_Ranges.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.gbx_Calibration.SuspendLayout()
        Me.pnl_EquChannels.SuspendLayout()
        Me.pnl_Message.SuspendLayout()
        Me.pan_CompanyLogo.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbx_CommParms
        '
        Me.gbx_CommParms.Controls.Add(Me.ckb_OldPacketID)
        Me.gbx_CommParms.Controls.Add(Me.but_Scan)
        Me.gbx_CommParms.Controls.Add(Me.pcb_Led)
        Me.gbx_CommParms.Controls.Add(Me.ckb_Connect)
        Me.gbx_CommParms.Controls.Add(Me.cbx_InstrumentAddress)
        Me.gbx_CommParms.Controls.Add(Me.lbl_InstrumentAddress)
        Me.gbx_CommParms.Controls.Add(Me.ComboBaudRate)
        Me.gbx_CommParms.Controls.Add(Me.lbl_BaudRate)
        Me.gbx_CommParms.Controls.Add(Me.ComboSerialPorts)
        Me.gbx_CommParms.Controls.Add(Me.lbl_ComPort)
        Me.gbx_CommParms.Location = New System.Drawing.Point(4, 2)
        Me.gbx_CommParms.Name = "gbx_CommParms"
        Me.gbx_CommParms.Size = New System.Drawing.Size(300, 108)
        Me.gbx_CommParms.TabIndex = 0
        Me.gbx_CommParms.Tag = "_Communication"
        Me.gbx_CommParms.Text = "_Communication"
        '
        'lbl_ComPort
        '
        Me.lbl_ComPort.Location = New System.Drawing.Point(8, 20)
        Me.lbl_ComPort.Name = "lbl_ComPort"
        Me.lbl_ComPort.Size = New System.Drawing.Size(80, 15)
        Me.lbl_ComPort.TabIndex = 1
        Me.lbl_ComPort.Tag = "_SerialPort"
        Me.lbl_ComPort.Text = "_SerialPort"
        '
        'ComboSerialPorts
        '
        Me.ComboSerialPorts.Location = New System.Drawing.Point(92, 17)
        Me.ComboSerialPorts.Name = "ComboSerialPorts"
        Me.ComboSerialPorts.Size = New System.Drawing.Size(120, 21)
        Me.ComboSerialPorts.TabIndex = 2
        Me.ComboSerialPorts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_BaudRate
        '
        Me.lbl_BaudRate.Location = New System.Drawing.Point(8, 46)
        Me.lbl_BaudRate.Name = "lbl_BaudRate"
        Me.lbl_BaudRate.Size = New System.Drawing.Size(80, 15)
        Me.lbl_BaudRate.TabIndex = 3
        Me.lbl_BaudRate.Tag = "_BaudRate"
        Me.lbl_BaudRate.Text = "_BaudRate"
        '
        'ComboBaudRate
        '
        Me.ComboBaudRate.Items.AddRange(New Object() {"1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200"})
        Me.ComboBaudRate.Location = New System.Drawing.Point(92, 43)
        Me.ComboBaudRate.Name = "ComboBaudRate"
        Me.ComboBaudRate.Size = New System.Drawing.Size(120, 21)
        Me.ComboBaudRate.TabIndex = 4
        Me.ComboBaudRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_InstrumentAddress
        '
        Me.lbl_InstrumentAddress.Location = New System.Drawing.Point(8, 72)
        Me.lbl_InstrumentAddress.Name = "lbl_InstrumentAddress"
        Me.lbl_InstrumentAddress.Size = New System.Drawing.Size(80, 15)
        Me.lbl_InstrumentAddress.TabIndex = 5
        Me.lbl_InstrumentAddress.Tag = "_Address"
        Me.lbl_InstrumentAddress.Text = "_Address"
        '
        'cbx_InstrumentAddress
        '
        Me.cbx_InstrumentAddress.Items.AddRange(New Object() {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", "13", "14", "15", "16"})
        Me.cbx_InstrumentAddress.Location = New System.Drawing.Point(92, 69)
        Me.cbx_InstrumentAddress.Name = "cbx_InstrumentAddress"
        Me.cbx_InstrumentAddress.Size = New System.Drawing.Size(60, 21)
        Me.cbx_InstrumentAddress.TabIndex = 6
        Me.cbx_InstrumentAddress.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'ckb_Connect
        '
        Me.ckb_Connect.Location = New System.Drawing.Point(218, 16)
        Me.ckb_Connect.Name = "ckb_Connect"
        Me.ckb_Connect.Size = New System.Drawing.Size(76, 26)
        Me.ckb_Connect.TabIndex = 7
        Me.ckb_Connect.Tag = "_Connect"
        Me.ckb_Connect.Text = "_Connect"
        Me.ckb_Connect.Appearance = System.Windows.Forms.Appearance.Button
        Me.ckb_Connect.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ckb_Connect.UseVisualStyleBackColor = True
        '
        'pcb_Led
        '
        Me.pcb_Led.Location = New System.Drawing.Point(248, 46)
        Me.pcb_Led.Name = "pcb_Led"
        Me.pcb_Led.Size = New System.Drawing.Size(16, 16)
        Me.pcb_Led.TabIndex = 8
        Me.pcb_Led.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pcb_Led.TabStop = False
        '
        'but_Scan
        '
        Me.but_Scan.Location = New System.Drawing.Point(218, 68)
        Me.but_Scan.Name = "but_Scan"
        Me.but_Scan.Size = New System.Drawing.Size(76, 25)
        Me.but_Scan.TabIndex = 9
        Me.but_Scan.Tag = "_Scan"
        Me.but_Scan.Text = "_Scan"
        Me.but_Scan.UseVisualStyleBackColor = True
        '
        'ckb_OldPacketID
        '
        Me.ckb_OldPacketID.Location = New System.Drawing.Point(160, 71)
        Me.ckb_OldPacketID.Name = "ckb_OldPacketID"
        Me.ckb_OldPacketID.Size = New System.Drawing.Size(56, 17)
        Me.ckb_OldPacketID.TabIndex = 10
        Me.ckb_OldPacketID.Text = "ID<"
        Me.ckb_OldPacketID.Visible = False
        Me.ckb_OldPacketID.UseVisualStyleBackColor = True
        '
        'gbx_ActivePlatform
        '
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_ChannelNo)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_ErrorChannelNo)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_Error)
        Me.gbx_ActivePlatform.Controls.Add(Me.pcb_LedError)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_Overload)
        Me.gbx_ActivePlatform.Controls.Add(Me.pcb_LedOverload)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_Zero)
        Me.gbx_ActivePlatform.Controls.Add(Me.pcb_LedZero)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_Motion)
        Me.gbx_ActivePlatform.Controls.Add(Me.pcb_LedMotion)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_CalibratedPlatform)
        Me.gbx_ActivePlatform.Controls.Add(Me.pcb_LedCalibrated)
        Me.gbx_ActivePlatform.Controls.Add(Me.cbx_DisplayUnit)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_DisplayUnits)
        Me.gbx_ActivePlatform.Controls.Add(Me.cbx_DisplayChannel)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_DisplayChannel)
        Me.gbx_ActivePlatform.Controls.Add(Me.cbx_PlatformSelect)
        Me.gbx_ActivePlatform.Controls.Add(Me.lbl_SelectPlatform)
        Me.gbx_ActivePlatform.Controls.Add(Me.txb_Display)
        Me.gbx_ActivePlatform.Location = New System.Drawing.Point(308, 2)
        Me.gbx_ActivePlatform.Name = "gbx_ActivePlatform"
        Me.gbx_ActivePlatform.Size = New System.Drawing.Size(320, 108)
        Me.gbx_ActivePlatform.TabIndex = 11
        Me.gbx_ActivePlatform.Tag = "_ActivePlatform"
        Me.gbx_ActivePlatform.Text = "_ActivePlatform"
        '
        'txb_Display
        '
        Me.txb_Display.Location = New System.Drawing.Point(8, 16)
        Me.txb_Display.Name = "txb_Display"
        Me.txb_Display.Size = New System.Drawing.Size(170, 38)
        Me.txb_Display.TabIndex = 12
        Me.txb_Display.ReadOnly = True
        Me.txb_Display.TabStop = False
        Me.txb_Display.BackColor = System.Drawing.Color.Black
        Me.txb_Display.ForeColor = System.Drawing.Color.LimeGreen
        Me.txb_Display.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txb_Display.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!)
        '
        'lbl_SelectPlatform
        '
        Me.lbl_SelectPlatform.Location = New System.Drawing.Point(8, 60)
        Me.lbl_SelectPlatform.Name = "lbl_SelectPlatform"
        Me.lbl_SelectPlatform.Size = New System.Drawing.Size(60, 15)
        Me.lbl_SelectPlatform.TabIndex = 13
        Me.lbl_SelectPlatform.Tag = "_Platform"
        Me.lbl_SelectPlatform.Text = "_Platform"
        '
        'cbx_PlatformSelect
        '
        Me.cbx_PlatformSelect.Items.AddRange(New Object() {"1"})
        Me.cbx_PlatformSelect.Location = New System.Drawing.Point(70, 57)
        Me.cbx_PlatformSelect.Name = "cbx_PlatformSelect"
        Me.cbx_PlatformSelect.Size = New System.Drawing.Size(40, 21)
        Me.cbx_PlatformSelect.TabIndex = 14
        Me.cbx_PlatformSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_DisplayChannel
        '
        Me.lbl_DisplayChannel.Location = New System.Drawing.Point(116, 60)
        Me.lbl_DisplayChannel.Name = "lbl_DisplayChannel"
        Me.lbl_DisplayChannel.Size = New System.Drawing.Size(56, 15)
        Me.lbl_DisplayChannel.TabIndex = 15
        Me.lbl_DisplayChannel.Tag = "_Channel"
        Me.lbl_DisplayChannel.Text = "_Channel"
        '
        'cbx_DisplayChannel
        '
        Me.cbx_DisplayChannel.Items.AddRange(New Object() {"_All"})
        Me.cbx_DisplayChannel.Location = New System.Drawing.Point(174, 57)
        Me.cbx_DisplayChannel.Name = "cbx_DisplayChannel"
        Me.cbx_DisplayChannel.Size = New System.Drawing.Size(50, 21)
        Me.cbx_DisplayChannel.TabIndex = 16
        Me.cbx_DisplayChannel.Tag = "LocalizedCombo"
        Me.cbx_DisplayChannel.Text = ""
        Me.cbx_DisplayChannel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_DisplayUnits
        '
        Me.lbl_DisplayUnits.Location = New System.Drawing.Point(8, 84)
        Me.lbl_DisplayUnits.Name = "lbl_DisplayUnits"
        Me.lbl_DisplayUnits.Size = New System.Drawing.Size(60, 15)
        Me.lbl_DisplayUnits.TabIndex = 17
        Me.lbl_DisplayUnits.Tag = "_DisplayUnit"
        Me.lbl_DisplayUnits.Text = "_DisplayUnit"
        '
        'cbx_DisplayUnit
        '
        Me.cbx_DisplayUnit.Items.AddRange(New Object() {"_AdcPoints", "_mVV", "_Weight"})
        Me.cbx_DisplayUnit.Location = New System.Drawing.Point(70, 81)
        Me.cbx_DisplayUnit.Name = "cbx_DisplayUnit"
        Me.cbx_DisplayUnit.Size = New System.Drawing.Size(104, 21)
        Me.cbx_DisplayUnit.TabIndex = 18
        Me.cbx_DisplayUnit.Tag = "LocalizedCombo"
        Me.cbx_DisplayUnit.Text = ""
        Me.cbx_DisplayUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'pcb_LedCalibrated
        '
        Me.pcb_LedCalibrated.Location = New System.Drawing.Point(232, 15)
        Me.pcb_LedCalibrated.Name = "pcb_LedCalibrated"
        Me.pcb_LedCalibrated.Size = New System.Drawing.Size(12, 12)
        Me.pcb_LedCalibrated.TabIndex = 19
        Me.pcb_LedCalibrated.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pcb_LedCalibrated.TabStop = False
        '
        'lbl_CalibratedPlatform
        '
        Me.lbl_CalibratedPlatform.Location = New System.Drawing.Point(248, 14)
        Me.lbl_CalibratedPlatform.Name = "lbl_CalibratedPlatform"
        Me.lbl_CalibratedPlatform.Size = New System.Drawing.Size(70, 15)
        Me.lbl_CalibratedPlatform.TabIndex = 20
        Me.lbl_CalibratedPlatform.Tag = "_Calibrated"
        Me.lbl_CalibratedPlatform.Text = "_Calibrated"
        '
        'pcb_LedMotion
        '
        Me.pcb_LedMotion.Location = New System.Drawing.Point(232, 31)
        Me.pcb_LedMotion.Name = "pcb_LedMotion"
        Me.pcb_LedMotion.Size = New System.Drawing.Size(12, 12)
        Me.pcb_LedMotion.TabIndex = 21
        Me.pcb_LedMotion.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pcb_LedMotion.TabStop = False
        '
        'lbl_Motion
        '
        Me.lbl_Motion.Location = New System.Drawing.Point(248, 30)
        Me.lbl_Motion.Name = "lbl_Motion"
        Me.lbl_Motion.Size = New System.Drawing.Size(70, 15)
        Me.lbl_Motion.TabIndex = 22
        Me.lbl_Motion.Tag = "_Motion"
        Me.lbl_Motion.Text = "_Motion"
        '
        'pcb_LedZero
        '
        Me.pcb_LedZero.Location = New System.Drawing.Point(232, 47)
        Me.pcb_LedZero.Name = "pcb_LedZero"
        Me.pcb_LedZero.Size = New System.Drawing.Size(12, 12)
        Me.pcb_LedZero.TabIndex = 23
        Me.pcb_LedZero.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pcb_LedZero.TabStop = False
        '
        'lbl_Zero
        '
        Me.lbl_Zero.Location = New System.Drawing.Point(248, 46)
        Me.lbl_Zero.Name = "lbl_Zero"
        Me.lbl_Zero.Size = New System.Drawing.Size(70, 15)
        Me.lbl_Zero.TabIndex = 24
        Me.lbl_Zero.Tag = "_Zero"
        Me.lbl_Zero.Text = "_Zero"
        '
        'pcb_LedOverload
        '
        Me.pcb_LedOverload.Location = New System.Drawing.Point(232, 63)
        Me.pcb_LedOverload.Name = "pcb_LedOverload"
        Me.pcb_LedOverload.Size = New System.Drawing.Size(12, 12)
        Me.pcb_LedOverload.TabIndex = 25
        Me.pcb_LedOverload.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pcb_LedOverload.TabStop = False
        '
        'lbl_Overload
        '
        Me.lbl_Overload.Location = New System.Drawing.Point(248, 62)
        Me.lbl_Overload.Name = "lbl_Overload"
        Me.lbl_Overload.Size = New System.Drawing.Size(70, 15)
        Me.lbl_Overload.TabIndex = 26
        Me.lbl_Overload.Tag = "_Overload"
        Me.lbl_Overload.Text = "_Overload"
        '
        'pcb_LedError
        '
        Me.pcb_LedError.Location = New System.Drawing.Point(232, 79)
        Me.pcb_LedError.Name = "pcb_LedError"
        Me.pcb_LedError.Size = New System.Drawing.Size(12, 12)
        Me.pcb_LedError.TabIndex = 27
        Me.pcb_LedError.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pcb_LedError.TabStop = False
        '
        'lbl_Error
        '
        Me.lbl_Error.Location = New System.Drawing.Point(248, 78)
        Me.lbl_Error.Name = "lbl_Error"
        Me.lbl_Error.Size = New System.Drawing.Size(70, 15)
        Me.lbl_Error.TabIndex = 28
        Me.lbl_Error.Tag = "_Error"
        Me.lbl_Error.Text = "_Error"
        '
        'lbl_ErrorChannelNo
        '
        Me.lbl_ErrorChannelNo.Location = New System.Drawing.Point(182, 84)
        Me.lbl_ErrorChannelNo.Name = "lbl_ErrorChannelNo"
        Me.lbl_ErrorChannelNo.Size = New System.Drawing.Size(70, 15)
        Me.lbl_ErrorChannelNo.TabIndex = 29
        Me.lbl_ErrorChannelNo.Tag = "_ErrorChannel"
        Me.lbl_ErrorChannelNo.Text = "_ErrorChannel"
        Me.lbl_ErrorChannelNo.Visible = False
        Me.lbl_ErrorChannelNo.ForeColor = System.Drawing.Color.Red
        '
        'lbl_ChannelNo
        '
        Me.lbl_ChannelNo.Location = New System.Drawing.Point(254, 84)
        Me.lbl_ChannelNo.Name = "lbl_ChannelNo"
        Me.lbl_ChannelNo.Size = New System.Drawing.Size(30, 15)
        Me.lbl_ChannelNo.TabIndex = 30
        Me.lbl_ChannelNo.Text = "0"
        Me.lbl_ChannelNo.Visible = False
        Me.lbl_ChannelNo.ForeColor = System.Drawing.Color.Red
        '
        'tbc_Pages
        '
        Me.tbc_Pages.Controls.Add(Me.tbp_Settings)
        Me.tbc_Pages.Controls.Add(Me.tbp_Calibration)
        Me.tbc_Pages.Controls.Add(Me.tbp_Equalization)
        Me.tbc_Pages.Location = New System.Drawing.Point(4, 112)
        Me.tbc_Pages.Name = "tbc_Pages"
        Me.tbc_Pages.Size = New System.Drawing.Size(624, 296)
        Me.tbc_Pages.TabIndex = 31
        '
        'tbp_Settings
        '
        Me.tbp_Settings.Controls.Add(Me.GroupBox4)
        Me.tbp_Settings.Controls.Add(Me.gbx_Ranges)
        Me.tbp_Settings.Controls.Add(Me.gbx_Platform)
        Me.tbp_Settings.Controls.Add(Me.gbx_Settings)
        Me.tbp_Settings.Controls.Add(Me.gbx_Instrument)
        Me.tbp_Settings.Name = "tbp_Settings"
        Me.tbp_Settings.Size = New System.Drawing.Size(616, 270)
        Me.tbp_Settings.TabIndex = 32
        Me.tbp_Settings.Tag = "_Settings"
        Me.tbp_Settings.Text = "_Settings"
        Me.tbp_Settings.UseVisualStyleBackColor = True
        '
        'tbp_Calibration
        '
        Me.tbp_Calibration.Controls.Add(Me.cbx_FilterCal)
        Me.tbp_Calibration.Controls.Add(Me.lbl_FilterCal)
        Me.tbp_Calibration.Controls.Add(Me.ckb_LiveUpdate)
        Me.tbp_Calibration.Controls.Add(Me.but_CalNewZero)
        Me.tbp_Calibration.Controls.Add(Me.but_CalAbort)
        Me.tbp_Calibration.Controls.Add(Me.but_CalBack)
        Me.tbp_Calibration.Controls.Add(Me.but_CalCapture)
        Me.tbp_Calibration.Controls.Add(Me.but_CalZero)
        Me.tbp_Calibration.Controls.Add(Me.but_CalStart)
        Me.tbp_Calibration.Controls.Add(Me.gbx_Calibration)
        Me.tbp_Calibration.Name = "tbp_Calibration"
        Me.tbp_Calibration.Size = New System.Drawing.Size(616, 270)
        Me.tbp_Calibration.TabIndex = 33
        Me.tbp_Calibration.Tag = "_Calibration"
        Me.tbp_Calibration.Text = "_Calibration"
        Me.tbp_Calibration.UseVisualStyleBackColor = True
        '
        'tbp_Equalization
        '
        Me.tbp_Equalization.Controls.Add(Me.cbx_FilterEqu)
        Me.tbp_Equalization.Controls.Add(Me.lbl_FilterEqu)
        Me.tbp_Equalization.Controls.Add(Me.but_EquBackToZero)
        Me.tbp_Equalization.Controls.Add(Me.but_EquAbort)
        Me.tbp_Equalization.Controls.Add(Me.but_EquCapture)
        Me.tbp_Equalization.Controls.Add(Me.but_EquZero)
        Me.tbp_Equalization.Controls.Add(Me.but_EquStart)
        Me.tbp_Equalization.Controls.Add(Me.pnl_EquChannels)
        Me.tbp_Equalization.Controls.Add(Me.lbl_EquCoefficient)
        Me.tbp_Equalization.Controls.Add(Me.lbl_EquAdcPoints)
        Me.tbp_Equalization.Controls.Add(Me.lbl_EquChannel)
        Me.tbp_Equalization.Name = "tbp_Equalization"
        Me.tbp_Equalization.Size = New System.Drawing.Size(616, 270)
        Me.tbp_Equalization.TabIndex = 34
        Me.tbp_Equalization.Tag = "_Equalization"
        Me.tbp_Equalization.Text = "_Equalization"
        Me.tbp_Equalization.UseVisualStyleBackColor = True
        '
        'gbx_Instrument
        '
        Me.gbx_Instrument.Controls.Add(Me.cbx_PlatformCount)
        Me.gbx_Instrument.Controls.Add(Me.lbl_NumberOfPlatforms)
        Me.gbx_Instrument.Controls.Add(Me.lbl_ApplicationVer_Value)
        Me.gbx_Instrument.Controls.Add(Me.lbl_ApplicationVer)
        Me.gbx_Instrument.Controls.Add(Me.lbl_SerialNumber_Value)
        Me.gbx_Instrument.Controls.Add(Me.lbl_SerialNumber)
        Me.gbx_Instrument.Controls.Add(Me.lbl_HardwareID_Value)
        Me.gbx_Instrument.Controls.Add(Me.lbl_HardwareID)
        Me.gbx_Instrument.Location = New System.Drawing.Point(4, 4)
        Me.gbx_Instrument.Name = "gbx_Instrument"
        Me.gbx_Instrument.Size = New System.Drawing.Size(200, 122)
        Me.gbx_Instrument.TabIndex = 35
        Me.gbx_Instrument.Tag = "_Instrument"
        Me.gbx_Instrument.Text = "_Instrument"
        '
        'lbl_HardwareID
        '
        Me.lbl_HardwareID.Location = New System.Drawing.Point(6, 20)
        Me.lbl_HardwareID.Name = "lbl_HardwareID"
        Me.lbl_HardwareID.Size = New System.Drawing.Size(86, 15)
        Me.lbl_HardwareID.TabIndex = 36
        Me.lbl_HardwareID.Tag = "_HardwareID"
        Me.lbl_HardwareID.Text = "_HardwareID"
        '
        'lbl_HardwareID_Value
        '
        Me.lbl_HardwareID_Value.Location = New System.Drawing.Point(94, 20)
        Me.lbl_HardwareID_Value.Name = "lbl_HardwareID_Value"
        Me.lbl_HardwareID_Value.Size = New System.Drawing.Size(100, 15)
        Me.lbl_HardwareID_Value.TabIndex = 37
        Me.lbl_HardwareID_Value.Text = ""
        '
        'lbl_SerialNumber
        '
        Me.lbl_SerialNumber.Location = New System.Drawing.Point(6, 42)
        Me.lbl_SerialNumber.Name = "lbl_SerialNumber"
        Me.lbl_SerialNumber.Size = New System.Drawing.Size(86, 15)
        Me.lbl_SerialNumber.TabIndex = 38
        Me.lbl_SerialNumber.Tag = "_SerialNumber"
        Me.lbl_SerialNumber.Text = "_SerialNumber"
        '
        'lbl_SerialNumber_Value
        '
        Me.lbl_SerialNumber_Value.Location = New System.Drawing.Point(94, 42)
        Me.lbl_SerialNumber_Value.Name = "lbl_SerialNumber_Value"
        Me.lbl_SerialNumber_Value.Size = New System.Drawing.Size(100, 15)
        Me.lbl_SerialNumber_Value.TabIndex = 39
        Me.lbl_SerialNumber_Value.Text = ""
        '
        'lbl_ApplicationVer
        '
        Me.lbl_ApplicationVer.Location = New System.Drawing.Point(6, 64)
        Me.lbl_ApplicationVer.Name = "lbl_ApplicationVer"
        Me.lbl_ApplicationVer.Size = New System.Drawing.Size(86, 15)
        Me.lbl_ApplicationVer.TabIndex = 40
        Me.lbl_ApplicationVer.Tag = "_ApplicationVer"
        Me.lbl_ApplicationVer.Text = "_ApplicationVer"
        '
        'lbl_ApplicationVer_Value
        '
        Me.lbl_ApplicationVer_Value.Location = New System.Drawing.Point(94, 64)
        Me.lbl_ApplicationVer_Value.Name = "lbl_ApplicationVer_Value"
        Me.lbl_ApplicationVer_Value.Size = New System.Drawing.Size(100, 15)
        Me.lbl_ApplicationVer_Value.TabIndex = 41
        Me.lbl_ApplicationVer_Value.Text = ""
        '
        'lbl_NumberOfPlatforms
        '
        Me.lbl_NumberOfPlatforms.Location = New System.Drawing.Point(6, 90)
        Me.lbl_NumberOfPlatforms.Name = "lbl_NumberOfPlatforms"
        Me.lbl_NumberOfPlatforms.Size = New System.Drawing.Size(86, 15)
        Me.lbl_NumberOfPlatforms.TabIndex = 42
        Me.lbl_NumberOfPlatforms.Tag = "_NumberOfPlatforms"
        Me.lbl_NumberOfPlatforms.Text = "_NumberOfPlatforms"
        '
        'cbx_PlatformCount
        '
        Me.cbx_PlatformCount.Location = New System.Drawing.Point(94, 87)
        Me.cbx_PlatformCount.Name = "cbx_PlatformCount"
        Me.cbx_PlatformCount.Size = New System.Drawing.Size(50, 21)
        Me.cbx_PlatformCount.TabIndex = 43
        Me.cbx_PlatformCount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'gbx_Settings
        '
        Me.gbx_Settings.Controls.Add(Me.txb_CalZoneG)
        Me.gbx_Settings.Controls.Add(Me.lbl_CalZoneG)
        Me.gbx_Settings.Controls.Add(Me.txb_UseZoneG)
        Me.gbx_Settings.Controls.Add(Me.lbl_UserZoneG)
        Me.gbx_Settings.Controls.Add(Me.cbx_DigitalCellBrand)
        Me.gbx_Settings.Controls.Add(Me.lbl_DigitalCellBrand)
        Me.gbx_Settings.Location = New System.Drawing.Point(4, 130)
        Me.gbx_Settings.Name = "gbx_Settings"
        Me.gbx_Settings.Size = New System.Drawing.Size(200, 110)
        Me.gbx_Settings.TabIndex = 44
        Me.gbx_Settings.Tag = "_Gravity"
        Me.gbx_Settings.Text = "_Gravity"
        '
        'lbl_DigitalCellBrand
        '
        Me.lbl_DigitalCellBrand.Location = New System.Drawing.Point(6, 22)
        Me.lbl_DigitalCellBrand.Name = "lbl_DigitalCellBrand"
        Me.lbl_DigitalCellBrand.Size = New System.Drawing.Size(86, 15)
        Me.lbl_DigitalCellBrand.TabIndex = 45
        Me.lbl_DigitalCellBrand.Tag = "_DigitalCellBrand"
        Me.lbl_DigitalCellBrand.Text = "_DigitalCellBrand"
        '
        'cbx_DigitalCellBrand
        '
        Me.cbx_DigitalCellBrand.Location = New System.Drawing.Point(94, 19)
        Me.cbx_DigitalCellBrand.Name = "cbx_DigitalCellBrand"
        Me.cbx_DigitalCellBrand.Size = New System.Drawing.Size(100, 21)
        Me.cbx_DigitalCellBrand.TabIndex = 46
        Me.cbx_DigitalCellBrand.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_UserZoneG
        '
        Me.lbl_UserZoneG.Location = New System.Drawing.Point(6, 50)
        Me.lbl_UserZoneG.Name = "lbl_UserZoneG"
        Me.lbl_UserZoneG.Size = New System.Drawing.Size(86, 15)
        Me.lbl_UserZoneG.TabIndex = 47
        Me.lbl_UserZoneG.Tag = "_UseZoneG"
        Me.lbl_UserZoneG.Text = "_UseZoneG"
        '
        'txb_UseZoneG
        '
        Me.txb_UseZoneG.Location = New System.Drawing.Point(94, 47)
        Me.txb_UseZoneG.Name = "txb_UseZoneG"
        Me.txb_UseZoneG.Size = New System.Drawing.Size(70, 20)
        Me.txb_UseZoneG.TabIndex = 48
        '
        'lbl_CalZoneG
        '
        Me.lbl_CalZoneG.Location = New System.Drawing.Point(6, 78)
        Me.lbl_CalZoneG.Name = "lbl_CalZoneG"
        Me.lbl_CalZoneG.Size = New System.Drawing.Size(86, 15)
        Me.lbl_CalZoneG.TabIndex = 49
        Me.lbl_CalZoneG.Tag = "_CalZoneG"
        Me.lbl_CalZoneG.Text = "_CalZoneG"
        '
        'txb_CalZoneG
        '
        Me.txb_CalZoneG.Location = New System.Drawing.Point(94, 75)
        Me.txb_CalZoneG.Name = "txb_CalZoneG"
        Me.txb_CalZoneG.Size = New System.Drawing.Size(70, 20)
        Me.txb_CalZoneG.TabIndex = 50
        '
        'gbx_Platform
        '
        Me.gbx_Platform.Controls.Add(Me.cbx_Filter)
        Me.gbx_Platform.Controls.Add(Me.lbl_Filter)
        Me.gbx_Platform.Controls.Add(Me.cbx_DecimalDigits)
        Me.gbx_Platform.Controls.Add(Me.lbl_DecimalDigits)
        Me.gbx_Platform.Controls.Add(Me.cbx_WeightUnit)
        Me.gbx_Platform.Controls.Add(Me.lbl_WeightUnit)
        Me.gbx_Platform.Controls.Add(Me.cbx_ChannelCount)
        Me.gbx_Platform.Controls.Add(Me.lbl_NumberOfChannels)
        Me.gbx_Platform.Controls.Add(Me.cbx_PlatformType)
        Me.gbx_Platform.Controls.Add(Me.lbl_PlatformType)
        Me.gbx_Platform.Location = New System.Drawing.Point(208, 4)
        Me.gbx_Platform.Name = "gbx_Platform"
        Me.gbx_Platform.Size = New System.Drawing.Size(200, 236)
        Me.gbx_Platform.TabIndex = 51
        Me.gbx_Platform.Tag = "_PlatformSettings"
        Me.gbx_Platform.Text = "_PlatformSettings"
        '
        'lbl_PlatformType
        '
        Me.lbl_PlatformType.Location = New System.Drawing.Point(6, 24)
        Me.lbl_PlatformType.Name = "lbl_PlatformType"
        Me.lbl_PlatformType.Size = New System.Drawing.Size(90, 15)
        Me.lbl_PlatformType.TabIndex = 52
        Me.lbl_PlatformType.Tag = "_PlatformType"
        Me.lbl_PlatformType.Text = "_PlatformType"
        '
        'cbx_PlatformType
        '
        Me.cbx_PlatformType.Items.AddRange(New Object() {"_Analog", "_Digital", "_Isolated"})
        Me.cbx_PlatformType.Location = New System.Drawing.Point(98, 21)
        Me.cbx_PlatformType.Name = "cbx_PlatformType"
        Me.cbx_PlatformType.Size = New System.Drawing.Size(96, 21)
        Me.cbx_PlatformType.TabIndex = 53
        Me.cbx_PlatformType.Tag = "LocalizedCombo"
        Me.cbx_PlatformType.Text = ""
        Me.cbx_PlatformType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_NumberOfChannels
        '
        Me.lbl_NumberOfChannels.Location = New System.Drawing.Point(6, 54)
        Me.lbl_NumberOfChannels.Name = "lbl_NumberOfChannels"
        Me.lbl_NumberOfChannels.Size = New System.Drawing.Size(90, 15)
        Me.lbl_NumberOfChannels.TabIndex = 54
        Me.lbl_NumberOfChannels.Tag = "_NumberOfChannels"
        Me.lbl_NumberOfChannels.Text = "_NumberOfChannels"
        '
        'cbx_ChannelCount
        '
        Me.cbx_ChannelCount.Location = New System.Drawing.Point(98, 51)
        Me.cbx_ChannelCount.Name = "cbx_ChannelCount"
        Me.cbx_ChannelCount.Size = New System.Drawing.Size(96, 21)
        Me.cbx_ChannelCount.TabIndex = 55
        Me.cbx_ChannelCount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_WeightUnit
        '
        Me.lbl_WeightUnit.Location = New System.Drawing.Point(6, 84)
        Me.lbl_WeightUnit.Name = "lbl_WeightUnit"
        Me.lbl_WeightUnit.Size = New System.Drawing.Size(90, 15)
        Me.lbl_WeightUnit.TabIndex = 56
        Me.lbl_WeightUnit.Tag = "_WeightUnit"
        Me.lbl_WeightUnit.Text = "_WeightUnit"
        '
        'cbx_WeightUnit
        '
        Me.cbx_WeightUnit.Items.AddRange(New Object() {"kg", "g", "t", "lb"})
        Me.cbx_WeightUnit.Location = New System.Drawing.Point(98, 81)
        Me.cbx_WeightUnit.Name = "cbx_WeightUnit"
        Me.cbx_WeightUnit.Size = New System.Drawing.Size(96, 21)
        Me.cbx_WeightUnit.TabIndex = 57
        Me.cbx_WeightUnit.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_DecimalDigits
        '
        Me.lbl_DecimalDigits.Location = New System.Drawing.Point(6, 114)
        Me.lbl_DecimalDigits.Name = "lbl_DecimalDigits"
        Me.lbl_DecimalDigits.Size = New System.Drawing.Size(90, 15)
        Me.lbl_DecimalDigits.TabIndex = 58
        Me.lbl_DecimalDigits.Tag = "_DecimalDigits"
        Me.lbl_DecimalDigits.Text = "_DecimalDigits"
        '
        'cbx_DecimalDigits
        '
        Me.cbx_DecimalDigits.Items.AddRange(New Object() {"0", "0.0", "0.00", "0.000"})
        Me.cbx_DecimalDigits.Location = New System.Drawing.Point(98, 111)
        Me.cbx_DecimalDigits.Name = "cbx_DecimalDigits"
        Me.cbx_DecimalDigits.Size = New System.Drawing.Size(96, 21)
        Me.cbx_DecimalDigits.TabIndex = 59
        Me.cbx_DecimalDigits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_Filter
        '
        Me.lbl_Filter.Location = New System.Drawing.Point(6, 144)
        Me.lbl_Filter.Name = "lbl_Filter"
        Me.lbl_Filter.Size = New System.Drawing.Size(90, 15)
        Me.lbl_Filter.TabIndex = 60
        Me.lbl_Filter.Tag = "_Filter"
        Me.lbl_Filter.Text = "_Filter"
        '
        'cbx_Filter
        '
        Me.cbx_Filter.Location = New System.Drawing.Point(98, 141)
        Me.cbx_Filter.Name = "cbx_Filter"
        Me.cbx_Filter.Size = New System.Drawing.Size(96, 21)
        Me.cbx_Filter.TabIndex = 61
        Me.cbx_Filter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'gbx_Ranges
        '
        Me.gbx_Ranges.Controls.Add(Me.cbx_Div3)
        Me.gbx_Ranges.Controls.Add(Me.txb_Range3)
        Me.gbx_Ranges.Controls.Add(Me.lbl_Range3)
        Me.gbx_Ranges.Controls.Add(Me.cbx_Div2)
        Me.gbx_Ranges.Controls.Add(Me.txb_Range2)
        Me.gbx_Ranges.Controls.Add(Me.lbl_Range2)
        Me.gbx_Ranges.Controls.Add(Me.cbx_Div1)
        Me.gbx_Ranges.Controls.Add(Me.txb_Range1)
        Me.gbx_Ranges.Controls.Add(Me.lbl_Range1)
        Me.gbx_Ranges.Controls.Add(Me.lbl_Div)
        Me.gbx_Ranges.Controls.Add(Me.lbl_Range)
        Me.gbx_Ranges.Controls.Add(Me.cbx_RangeCount)
        Me.gbx_Ranges.Controls.Add(Me.lbl_NumRanges)
        Me.gbx_Ranges.Controls.Add(Me.cbx_MultiRange)
        Me.gbx_Ranges.Controls.Add(Me.lbl_MultiRange)
        Me.gbx_Ranges.Location = New System.Drawing.Point(412, 4)
        Me.gbx_Ranges.Name = "gbx_Ranges"
        Me.gbx_Ranges.Size = New System.Drawing.Size(200, 158)
        Me.gbx_Ranges.TabIndex = 62
        Me.gbx_Ranges.Tag = "_Ranges"
        Me.gbx_Ranges.Text = "_Ranges"
        '
        'lbl_MultiRange
        '
        Me.lbl_MultiRange.Location = New System.Drawing.Point(6, 22)
        Me.lbl_MultiRange.Name = "lbl_MultiRange"
        Me.lbl_MultiRange.Size = New System.Drawing.Size(70, 15)
        Me.lbl_MultiRange.TabIndex = 63
        Me.lbl_MultiRange.Tag = "_MultiRange"
        Me.lbl_MultiRange.Text = "_MultiRange"
        '
        'cbx_MultiRange
        '
        Me.cbx_MultiRange.Items.AddRange(New Object() {"_MultiRangeNone", "_MultiInterval", "_MultiRangeStandard"})
        Me.cbx_MultiRange.Location = New System.Drawing.Point(80, 19)
        Me.cbx_MultiRange.Name = "cbx_MultiRange"
        Me.cbx_MultiRange.Size = New System.Drawing.Size(114, 21)
        Me.cbx_MultiRange.TabIndex = 64
        Me.cbx_MultiRange.Tag = "LocalizedCombo"
        Me.cbx_MultiRange.Text = ""
        Me.cbx_MultiRange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_NumRanges
        '
        Me.lbl_NumRanges.Location = New System.Drawing.Point(6, 48)
        Me.lbl_NumRanges.Name = "lbl_NumRanges"
        Me.lbl_NumRanges.Size = New System.Drawing.Size(70, 15)
        Me.lbl_NumRanges.TabIndex = 65
        Me.lbl_NumRanges.Tag = "_NumRanges"
        Me.lbl_NumRanges.Text = "_NumRanges"
        '
        'cbx_RangeCount
        '
        Me.cbx_RangeCount.Items.AddRange(New Object() {"1", "2", "3"})
        Me.cbx_RangeCount.Location = New System.Drawing.Point(80, 45)
        Me.cbx_RangeCount.Name = "cbx_RangeCount"
        Me.cbx_RangeCount.Size = New System.Drawing.Size(50, 21)
        Me.cbx_RangeCount.TabIndex = 66
        Me.cbx_RangeCount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_Range
        '
        Me.lbl_Range.Location = New System.Drawing.Point(30, 72)
        Me.lbl_Range.Name = "lbl_Range"
        Me.lbl_Range.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Range.TabIndex = 67
        Me.lbl_Range.Tag = "_Range"
        Me.lbl_Range.Text = "_Range"
        '
        'lbl_Div
        '
        Me.lbl_Div.Location = New System.Drawing.Point(116, 72)
        Me.lbl_Div.Name = "lbl_Div"
        Me.lbl_Div.Size = New System.Drawing.Size(70, 15)
        Me.lbl_Div.TabIndex = 68
        Me.lbl_Div.Tag = "_Div"
        Me.lbl_Div.Text = "_Div"
        '
        'lbl_Range1
        '
        Me.lbl_Range1.Location = New System.Drawing.Point(6, 90)
        Me.lbl_Range1.Name = "lbl_Range1"
        Me.lbl_Range1.Size = New System.Drawing.Size(22, 15)
        Me.lbl_Range1.TabIndex = 69
        Me.lbl_Range1.Text = "1"
        '
        'txb_Range1
        '
        Me.txb_Range1.Location = New System.Drawing.Point(30, 87)
        Me.txb_Range1.Name = "txb_Range1"
        Me.txb_Range1.Size = New System.Drawing.Size(80, 20)
        Me.txb_Range1.TabIndex = 70
        Me.txb_Range1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cbx_Div1
        '
        Me.cbx_Div1.Location = New System.Drawing.Point(116, 87)
        Me.cbx_Div1.Name = "cbx_Div1"
        Me.cbx_Div1.Size = New System.Drawing.Size(70, 21)
        Me.cbx_Div1.TabIndex = 71
        Me.cbx_Div1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_Range2
        '
        Me.lbl_Range2.Location = New System.Drawing.Point(6, 112)
        Me.lbl_Range2.Name = "lbl_Range2"
        Me.lbl_Range2.Size = New System.Drawing.Size(22, 15)
        Me.lbl_Range2.TabIndex = 72
        Me.lbl_Range2.Text = "2"
        '
        'txb_Range2
        '
        Me.txb_Range2.Location = New System.Drawing.Point(30, 109)
        Me.txb_Range2.Name = "txb_Range2"
        Me.txb_Range2.Size = New System.Drawing.Size(80, 20)
        Me.txb_Range2.TabIndex = 73
        Me.txb_Range2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cbx_Div2
        '
        Me.cbx_Div2.Location = New System.Drawing.Point(116, 109)
        Me.cbx_Div2.Name = "cbx_Div2"
        Me.cbx_Div2.Size = New System.Drawing.Size(70, 21)
        Me.cbx_Div2.TabIndex = 74
        Me.cbx_Div2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_Range3
        '
        Me.lbl_Range3.Location = New System.Drawing.Point(6, 134)
        Me.lbl_Range3.Name = "lbl_Range3"
        Me.lbl_Range3.Size = New System.Drawing.Size(22, 15)
        Me.lbl_Range3.TabIndex = 75
        Me.lbl_Range3.Text = "3"
        '
        'txb_Range3
        '
        Me.txb_Range3.Location = New System.Drawing.Point(30, 131)
        Me.txb_Range3.Name = "txb_Range3"
        Me.txb_Range3.Size = New System.Drawing.Size(80, 20)
        Me.txb_Range3.TabIndex = 76
        Me.txb_Range3.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cbx_Div3
        '
        Me.cbx_Div3.Location = New System.Drawing.Point(116, 131)
        Me.cbx_Div3.Name = "cbx_Div3"
        Me.cbx_Div3.Size = New System.Drawing.Size(70, 21)
        Me.cbx_Div3.TabIndex = 77
        Me.cbx_Div3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.but_Default)
        Me.GroupBox4.Controls.Add(Me.but_SaveOnInstrument)
        Me.GroupBox4.Controls.Add(Me.but_Transmit)
        Me.GroupBox4.Controls.Add(Me.but_Receive)
        Me.GroupBox4.Location = New System.Drawing.Point(412, 164)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(200, 76)
        Me.GroupBox4.TabIndex = 78
        Me.GroupBox4.Tag = "_Instrument"
        Me.GroupBox4.Text = "_Instrument"
        '
        'but_Receive
        '
        Me.but_Receive.Location = New System.Drawing.Point(6, 18)
        Me.but_Receive.Name = "but_Receive"
        Me.but_Receive.Size = New System.Drawing.Size(92, 25)
        Me.but_Receive.TabIndex = 79
        Me.but_Receive.Tag = "_Receive"
        Me.but_Receive.Text = "_Receive"
        Me.but_Receive.UseVisualStyleBackColor = True
        '
        'but_Transmit
        '
        Me.but_Transmit.Location = New System.Drawing.Point(102, 18)
        Me.but_Transmit.Name = "but_Transmit"
        Me.but_Transmit.Size = New System.Drawing.Size(92, 25)
        Me.but_Transmit.TabIndex = 80
        Me.but_Transmit.Tag = "_Transmit"
        Me.but_Transmit.Text = "_Transmit"
        Me.but_Transmit.UseVisualStyleBackColor = True
        '
        'but_SaveOnInstrument
        '
        Me.but_SaveOnInstrument.Location = New System.Drawing.Point(6, 46)
        Me.but_SaveOnInstrument.Name = "but_SaveOnInstrument"
        Me.but_SaveOnInstrument.Size = New System.Drawing.Size(92, 25)
        Me.but_SaveOnInstrument.TabIndex = 81
        Me.but_SaveOnInstrument.Tag = "_SaveOnInstrument"
        Me.but_SaveOnInstrument.Text = "_SaveOnInstrument"
        Me.but_SaveOnInstrument.UseVisualStyleBackColor = True
        '
        'but_Default
        '
        Me.but_Default.Location = New System.Drawing.Point(102, 46)
        Me.but_Default.Name = "but_Default"
        Me.but_Default.Size = New System.Drawing.Size(92, 25)
        Me.but_Default.TabIndex = 82
        Me.but_Default.Tag = "_Default"
        Me.but_Default.Text = "_Default"
        Me.but_Default.UseVisualStyleBackColor = True
        '
        'gbx_Calibration
        '
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalErrorMark)
        Me.gbx_Calibration.Controls.Add(Me.lbl_ArrowCalPt)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_8)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_8)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_8)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt8)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt8)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_8)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_7)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_7)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_7)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt7)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt7)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_7)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_6)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_6)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_6)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt6)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt6)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_6)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_5)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_5)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_5)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt5)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt5)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_5)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_4)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_4)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_4)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt4)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt4)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_4)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_3)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_3)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_3)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt3)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt3)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_3)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_2)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_2)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_2)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt2)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt2)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_2)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_1)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_1)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_1)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt1)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt1)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_1)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtMvVal_0)
        Me.gbx_Calibration.Controls.Add(Me.txb_CalPtConvVal_0)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPoint_0)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CheckCalPt0)
        Me.gbx_Calibration.Controls.Add(Me.txb_SampleCalPt0)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad_0)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPointsMvv)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalAdcPoints)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalSampleLoad)
        Me.gbx_Calibration.Controls.Add(Me.cbx_CalPointCount)
        Me.gbx_Calibration.Controls.Add(Me.lbl_CalPointCount)
        Me.gbx_Calibration.Location = New System.Drawing.Point(4, 4)
        Me.gbx_Calibration.Name = "gbx_Calibration"
        Me.gbx_Calibration.Size = New System.Drawing.Size(420, 240)
        Me.gbx_Calibration.TabIndex = 83
        Me.gbx_Calibration.Tag = "_CalibrationPoints"
        Me.gbx_Calibration.Text = "_CalibrationPoints"
        '
        'lbl_CalPointCount
        '
        Me.lbl_CalPointCount.Location = New System.Drawing.Point(6, 20)
        Me.lbl_CalPointCount.Name = "lbl_CalPointCount"
        Me.lbl_CalPointCount.Size = New System.Drawing.Size(110, 15)
        Me.lbl_CalPointCount.TabIndex = 84
        Me.lbl_CalPointCount.Tag = "_CalPointCount"
        Me.lbl_CalPointCount.Text = "_CalPointCount"
        '
        'cbx_CalPointCount
        '
        Me.cbx_CalPointCount.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "7", "8"})
        Me.cbx_CalPointCount.Location = New System.Drawing.Point(120, 17)
        Me.cbx_CalPointCount.Name = "cbx_CalPointCount"
        Me.cbx_CalPointCount.Size = New System.Drawing.Size(50, 21)
        Me.cbx_CalPointCount.TabIndex = 85
        Me.cbx_CalPointCount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_CalSampleLoad
        '
        Me.lbl_CalSampleLoad.Location = New System.Drawing.Point(30, 44)
        Me.lbl_CalSampleLoad.Name = "lbl_CalSampleLoad"
        Me.lbl_CalSampleLoad.Size = New System.Drawing.Size(90, 15)
        Me.lbl_CalSampleLoad.TabIndex = 86
        Me.lbl_CalSampleLoad.Tag = "_SampleLoad"
        Me.lbl_CalSampleLoad.Text = "_SampleLoad"
        '
        'lbl_CalAdcPoints
        '
        Me.lbl_CalAdcPoints.Location = New System.Drawing.Point(182, 44)
        Me.lbl_CalAdcPoints.Name = "lbl_CalAdcPoints"
        Me.lbl_CalAdcPoints.Size = New System.Drawing.Size(90, 15)
        Me.lbl_CalAdcPoints.TabIndex = 87
        Me.lbl_CalAdcPoints.Tag = "_AdcPoints"
        Me.lbl_CalAdcPoints.Text = "_AdcPoints"
        '
        'lbl_CalPointsMvv
        '
        Me.lbl_CalPointsMvv.Location = New System.Drawing.Point(298, 44)
        Me.lbl_CalPointsMvv.Name = "lbl_CalPointsMvv"
        Me.lbl_CalPointsMvv.Size = New System.Drawing.Size(90, 15)
        Me.lbl_CalPointsMvv.TabIndex = 88
        Me.lbl_CalPointsMvv.Tag = "_mVV"
        Me.lbl_CalPointsMvv.Text = "_mVV"
        '
        'lbl_CalSampleLoad_0
        '
        Me.lbl_CalSampleLoad_0.Location = New System.Drawing.Point(6, 63)
        Me.lbl_CalSampleLoad_0.Name = "lbl_CalSampleLoad_0"
        Me.lbl_CalSampleLoad_0.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_0.TabIndex = 89
        Me.lbl_CalSampleLoad_0.Text = "0"
        '
        'txb_SampleCalPt0
        '
        Me.txb_SampleCalPt0.Location = New System.Drawing.Point(30, 60)
        Me.txb_SampleCalPt0.Name = "txb_SampleCalPt0"
        Me.txb_SampleCalPt0.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt0.TabIndex = 90
        Me.txb_SampleCalPt0.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt0
        '
        Me.lbl_CheckCalPt0.Location = New System.Drawing.Point(142, 62)
        Me.lbl_CheckCalPt0.Name = "lbl_CheckCalPt0"
        Me.lbl_CheckCalPt0.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt0.TabIndex = 91
        Me.lbl_CheckCalPt0.Text = "✔"
        Me.lbl_CheckCalPt0.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt0.Visible = False
        '
        'lbl_CalPoint_0
        '
        Me.lbl_CalPoint_0.Location = New System.Drawing.Point(160, 63)
        Me.lbl_CalPoint_0.Name = "lbl_CalPoint_0"
        Me.lbl_CalPoint_0.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_0.TabIndex = 92
        Me.lbl_CalPoint_0.Text = "0"
        '
        'txb_CalPtConvVal_0
        '
        Me.txb_CalPtConvVal_0.Location = New System.Drawing.Point(182, 60)
        Me.txb_CalPtConvVal_0.Name = "txb_CalPtConvVal_0"
        Me.txb_CalPtConvVal_0.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_0.TabIndex = 93
        Me.txb_CalPtConvVal_0.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_0
        '
        Me.txb_CalPtMvVal_0.Location = New System.Drawing.Point(298, 60)
        Me.txb_CalPtMvVal_0.Name = "txb_CalPtMvVal_0"
        Me.txb_CalPtMvVal_0.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_0.TabIndex = 94
        Me.txb_CalPtMvVal_0.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CalSampleLoad_1
        '
        Me.lbl_CalSampleLoad_1.Location = New System.Drawing.Point(6, 82)
        Me.lbl_CalSampleLoad_1.Name = "lbl_CalSampleLoad_1"
        Me.lbl_CalSampleLoad_1.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_1.TabIndex = 95
        Me.lbl_CalSampleLoad_1.Text = "1"
        '
        'txb_SampleCalPt1
        '
        Me.txb_SampleCalPt1.Location = New System.Drawing.Point(30, 79)
        Me.txb_SampleCalPt1.Name = "txb_SampleCalPt1"
        Me.txb_SampleCalPt1.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt1.TabIndex = 96
        Me.txb_SampleCalPt1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt1
        '
        Me.lbl_CheckCalPt1.Location = New System.Drawing.Point(142, 81)
        Me.lbl_CheckCalPt1.Name = "lbl_CheckCalPt1"
        Me.lbl_CheckCalPt1.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt1.TabIndex = 97
        Me.lbl_CheckCalPt1.Text = "✔"
        Me.lbl_CheckCalPt1.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt1.Visible = False
        '
        'lbl_CalPoint_1
        '
        Me.lbl_CalPoint_1.Location = New System.Drawing.Point(160, 82)
        Me.lbl_CalPoint_1.Name = "lbl_CalPoint_1"
        Me.lbl_CalPoint_1.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_1.TabIndex = 98
        Me.lbl_CalPoint_1.Text = "1"
        '
        'txb_CalPtConvVal_1
        '
        Me.txb_CalPtConvVal_1.Location = New System.Drawing.Point(182, 79)
        Me.txb_CalPtConvVal_1.Name = "txb_CalPtConvVal_1"
        Me.txb_CalPtConvVal_1.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_1.TabIndex = 99
        Me.txb_CalPtConvVal_1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_1
        '
        Me.txb_CalPtMvVal_1.Location = New System.Drawing.Point(298, 79)
        Me.txb_CalPtMvVal_1.Name = "txb_CalPtMvVal_1"
        Me.txb_CalPtMvVal_1.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_1.TabIndex = 100
        Me.txb_CalPtMvVal_1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CalSampleLoad_2
        '
        Me.lbl_CalSampleLoad_2.Location = New System.Drawing.Point(6, 101)
        Me.lbl_CalSampleLoad_2.Name = "lbl_CalSampleLoad_2"
        Me.lbl_CalSampleLoad_2.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_2.TabIndex = 101
        Me.lbl_CalSampleLoad_2.Text = "2"
        '
        'txb_SampleCalPt2
        '
        Me.txb_SampleCalPt2.Location = New System.Drawing.Point(30, 98)
        Me.txb_SampleCalPt2.Name = "txb_SampleCalPt2"
        Me.txb_SampleCalPt2.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt2.TabIndex = 102
        Me.txb_SampleCalPt2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt2
        '
        Me.lbl_CheckCalPt2.Location = New System.Drawing.Point(142, 100)
        Me.lbl_CheckCalPt2.Name = "lbl_CheckCalPt2"
        Me.lbl_CheckCalPt2.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt2.TabIndex = 103
        Me.lbl_CheckCalPt2.Text = "✔"
        Me.lbl_CheckCalPt2.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt2.Visible = False
        '
        'lbl_CalPoint_2
        '
        Me.lbl_CalPoint_2.Location = New System.Drawing.Point(160, 101)
        Me.lbl_CalPoint_2.Name = "lbl_CalPoint_2"
        Me.lbl_CalPoint_2.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_2.TabIndex = 104
        Me.lbl_CalPoint_2.Text = "2"
        '
        'txb_CalPtConvVal_2
        '
        Me.txb_CalPtConvVal_2.Location = New System.Drawing.Point(182, 98)
        Me.txb_CalPtConvVal_2.Name = "txb_CalPtConvVal_2"
        Me.txb_CalPtConvVal_2.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_2.TabIndex = 105
        Me.txb_CalPtConvVal_2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_2
        '
        Me.txb_CalPtMvVal_2.Location = New System.Drawing.Point(298, 98)
        Me.txb_CalPtMvVal_2.Name = "txb_CalPtMvVal_2"
        Me.txb_CalPtMvVal_2.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_2.TabIndex = 106
        Me.txb_CalPtMvVal_2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CalSampleLoad_3
        '
        Me.lbl_CalSampleLoad_3.Location = New System.Drawing.Point(6, 120)
        Me.lbl_CalSampleLoad_3.Name = "lbl_CalSampleLoad_3"
        Me.lbl_CalSampleLoad_3.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_3.TabIndex = 107
        Me.lbl_CalSampleLoad_3.Text = "3"
        '
        'txb_SampleCalPt3
        '
        Me.txb_SampleCalPt3.Location = New System.Drawing.Point(30, 117)
        Me.txb_SampleCalPt3.Name = "txb_SampleCalPt3"
        Me.txb_SampleCalPt3.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt3.TabIndex = 108
        Me.txb_SampleCalPt3.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt3
        '
        Me.lbl_CheckCalPt3.Location = New System.Drawing.Point(142, 119)
        Me.lbl_CheckCalPt3.Name = "lbl_CheckCalPt3"
        Me.lbl_CheckCalPt3.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt3.TabIndex = 109
        Me.lbl_CheckCalPt3.Text = "✔"
        Me.lbl_CheckCalPt3.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt3.Visible = False
        '
        'lbl_CalPoint_3
        '
        Me.lbl_CalPoint_3.Location = New System.Drawing.Point(160, 120)
        Me.lbl_CalPoint_3.Name = "lbl_CalPoint_3"
        Me.lbl_CalPoint_3.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_3.TabIndex = 110
        Me.lbl_CalPoint_3.Text = "3"
        '
        'txb_CalPtConvVal_3
        '
        Me.txb_CalPtConvVal_3.Location = New System.Drawing.Point(182, 117)
        Me.txb_CalPtConvVal_3.Name = "txb_CalPtConvVal_3"
        Me.txb_CalPtConvVal_3.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_3.TabIndex = 111
        Me.txb_CalPtConvVal_3.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_3
        '
        Me.txb_CalPtMvVal_3.Location = New System.Drawing.Point(298, 117)
        Me.txb_CalPtMvVal_3.Name = "txb_CalPtMvVal_3"
        Me.txb_CalPtMvVal_3.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_3.TabIndex = 112
        Me.txb_CalPtMvVal_3.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CalSampleLoad_4
        '
        Me.lbl_CalSampleLoad_4.Location = New System.Drawing.Point(6, 139)
        Me.lbl_CalSampleLoad_4.Name = "lbl_CalSampleLoad_4"
        Me.lbl_CalSampleLoad_4.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_4.TabIndex = 113
        Me.lbl_CalSampleLoad_4.Text = "4"
        '
        'txb_SampleCalPt4
        '
        Me.txb_SampleCalPt4.Location = New System.Drawing.Point(30, 136)
        Me.txb_SampleCalPt4.Name = "txb_SampleCalPt4"
        Me.txb_SampleCalPt4.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt4.TabIndex = 114
        Me.txb_SampleCalPt4.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt4
        '
        Me.lbl_CheckCalPt4.Location = New System.Drawing.Point(142, 138)
        Me.lbl_CheckCalPt4.Name = "lbl_CheckCalPt4"
        Me.lbl_CheckCalPt4.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt4.TabIndex = 115
        Me.lbl_CheckCalPt4.Text = "✔"
        Me.lbl_CheckCalPt4.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt4.Visible = False
        '
        'lbl_CalPoint_4
        '
        Me.lbl_CalPoint_4.Location = New System.Drawing.Point(160, 139)
        Me.lbl_CalPoint_4.Name = "lbl_CalPoint_4"
        Me.lbl_CalPoint_4.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_4.TabIndex = 116
        Me.lbl_CalPoint_4.Text = "4"
        '
        'txb_CalPtConvVal_4
        '
        Me.txb_CalPtConvVal_4.Location = New System.Drawing.Point(182, 136)
        Me.txb_CalPtConvVal_4.Name = "txb_CalPtConvVal_4"
        Me.txb_CalPtConvVal_4.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_4.TabIndex = 117
        Me.txb_CalPtConvVal_4.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_4
        '
        Me.txb_CalPtMvVal_4.Location = New System.Drawing.Point(298, 136)
        Me.txb_CalPtMvVal_4.Name = "txb_CalPtMvVal_4"
        Me.txb_CalPtMvVal_4.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_4.TabIndex = 118
        Me.txb_CalPtMvVal_4.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CalSampleLoad_5
        '
        Me.lbl_CalSampleLoad_5.Location = New System.Drawing.Point(6, 158)
        Me.lbl_CalSampleLoad_5.Name = "lbl_CalSampleLoad_5"
        Me.lbl_CalSampleLoad_5.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_5.TabIndex = 119
        Me.lbl_CalSampleLoad_5.Text = "5"
        '
        'txb_SampleCalPt5
        '
        Me.txb_SampleCalPt5.Location = New System.Drawing.Point(30, 155)
        Me.txb_SampleCalPt5.Name = "txb_SampleCalPt5"
        Me.txb_SampleCalPt5.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt5.TabIndex = 120
        Me.txb_SampleCalPt5.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt5
        '
        Me.lbl_CheckCalPt5.Location = New System.Drawing.Point(142, 157)
        Me.lbl_CheckCalPt5.Name = "lbl_CheckCalPt5"
        Me.lbl_CheckCalPt5.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt5.TabIndex = 121
        Me.lbl_CheckCalPt5.Text = "✔"
        Me.lbl_CheckCalPt5.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt5.Visible = False
        '
        'lbl_CalPoint_5
        '
        Me.lbl_CalPoint_5.Location = New System.Drawing.Point(160, 158)
        Me.lbl_CalPoint_5.Name = "lbl_CalPoint_5"
        Me.lbl_CalPoint_5.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_5.TabIndex = 122
        Me.lbl_CalPoint_5.Text = "5"
        '
        'txb_CalPtConvVal_5
        '
        Me.txb_CalPtConvVal_5.Location = New System.Drawing.Point(182, 155)
        Me.txb_CalPtConvVal_5.Name = "txb_CalPtConvVal_5"
        Me.txb_CalPtConvVal_5.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_5.TabIndex = 123
        Me.txb_CalPtConvVal_5.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_5
        '
        Me.txb_CalPtMvVal_5.Location = New System.Drawing.Point(298, 155)
        Me.txb_CalPtMvVal_5.Name = "txb_CalPtMvVal_5"
        Me.txb_CalPtMvVal_5.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_5.TabIndex = 124
        Me.txb_CalPtMvVal_5.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CalSampleLoad_6
        '
        Me.lbl_CalSampleLoad_6.Location = New System.Drawing.Point(6, 177)
        Me.lbl_CalSampleLoad_6.Name = "lbl_CalSampleLoad_6"
        Me.lbl_CalSampleLoad_6.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_6.TabIndex = 125
        Me.lbl_CalSampleLoad_6.Text = "6"
        '
        'txb_SampleCalPt6
        '
        Me.txb_SampleCalPt6.Location = New System.Drawing.Point(30, 174)
        Me.txb_SampleCalPt6.Name = "txb_SampleCalPt6"
        Me.txb_SampleCalPt6.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt6.TabIndex = 126
        Me.txb_SampleCalPt6.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt6
        '
        Me.lbl_CheckCalPt6.Location = New System.Drawing.Point(142, 176)
        Me.lbl_CheckCalPt6.Name = "lbl_CheckCalPt6"
        Me.lbl_CheckCalPt6.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt6.TabIndex = 127
        Me.lbl_CheckCalPt6.Text = "✔"
        Me.lbl_CheckCalPt6.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt6.Visible = False
        '
        'lbl_CalPoint_6
        '
        Me.lbl_CalPoint_6.Location = New System.Drawing.Point(160, 177)
        Me.lbl_CalPoint_6.Name = "lbl_CalPoint_6"
        Me.lbl_CalPoint_6.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_6.TabIndex = 128
        Me.lbl_CalPoint_6.Text = "6"
        '
        'txb_CalPtConvVal_6
        '
        Me.txb_CalPtConvVal_6.Location = New System.Drawing.Point(182, 174)
        Me.txb_CalPtConvVal_6.Name = "txb_CalPtConvVal_6"
        Me.txb_CalPtConvVal_6.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_6.TabIndex = 129
        Me.txb_CalPtConvVal_6.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_6
        '
        Me.txb_CalPtMvVal_6.Location = New System.Drawing.Point(298, 174)
        Me.txb_CalPtMvVal_6.Name = "txb_CalPtMvVal_6"
        Me.txb_CalPtMvVal_6.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_6.TabIndex = 130
        Me.txb_CalPtMvVal_6.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CalSampleLoad_7
        '
        Me.lbl_CalSampleLoad_7.Location = New System.Drawing.Point(6, 196)
        Me.lbl_CalSampleLoad_7.Name = "lbl_CalSampleLoad_7"
        Me.lbl_CalSampleLoad_7.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_7.TabIndex = 131
        Me.lbl_CalSampleLoad_7.Text = "7"
        '
        'txb_SampleCalPt7
        '
        Me.txb_SampleCalPt7.Location = New System.Drawing.Point(30, 193)
        Me.txb_SampleCalPt7.Name = "txb_SampleCalPt7"
        Me.txb_SampleCalPt7.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt7.TabIndex = 132
        Me.txb_SampleCalPt7.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt7
        '
        Me.lbl_CheckCalPt7.Location = New System.Drawing.Point(142, 195)
        Me.lbl_CheckCalPt7.Name = "lbl_CheckCalPt7"
        Me.lbl_CheckCalPt7.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt7.TabIndex = 133
        Me.lbl_CheckCalPt7.Text = "✔"
        Me.lbl_CheckCalPt7.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt7.Visible = False
        '
        'lbl_CalPoint_7
        '
        Me.lbl_CalPoint_7.Location = New System.Drawing.Point(160, 196)
        Me.lbl_CalPoint_7.Name = "lbl_CalPoint_7"
        Me.lbl_CalPoint_7.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_7.TabIndex = 134
        Me.lbl_CalPoint_7.Text = "7"
        '
        'txb_CalPtConvVal_7
        '
        Me.txb_CalPtConvVal_7.Location = New System.Drawing.Point(182, 193)
        Me.txb_CalPtConvVal_7.Name = "txb_CalPtConvVal_7"
        Me.txb_CalPtConvVal_7.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_7.TabIndex = 135
        Me.txb_CalPtConvVal_7.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_7
        '
        Me.txb_CalPtMvVal_7.Location = New System.Drawing.Point(298, 193)
        Me.txb_CalPtMvVal_7.Name = "txb_CalPtMvVal_7"
        Me.txb_CalPtMvVal_7.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_7.TabIndex = 136
        Me.txb_CalPtMvVal_7.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CalSampleLoad_8
        '
        Me.lbl_CalSampleLoad_8.Location = New System.Drawing.Point(6, 215)
        Me.lbl_CalSampleLoad_8.Name = "lbl_CalSampleLoad_8"
        Me.lbl_CalSampleLoad_8.Size = New System.Drawing.Size(22, 15)
        Me.lbl_CalSampleLoad_8.TabIndex = 137
        Me.lbl_CalSampleLoad_8.Text = "8"
        '
        'txb_SampleCalPt8
        '
        Me.txb_SampleCalPt8.Location = New System.Drawing.Point(30, 212)
        Me.txb_SampleCalPt8.Name = "txb_SampleCalPt8"
        Me.txb_SampleCalPt8.Size = New System.Drawing.Size(90, 18)
        Me.txb_SampleCalPt8.TabIndex = 138
        Me.txb_SampleCalPt8.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_CheckCalPt8
        '
        Me.lbl_CheckCalPt8.Location = New System.Drawing.Point(142, 214)
        Me.lbl_CheckCalPt8.Name = "lbl_CheckCalPt8"
        Me.lbl_CheckCalPt8.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckCalPt8.TabIndex = 139
        Me.lbl_CheckCalPt8.Text = "✔"
        Me.lbl_CheckCalPt8.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckCalPt8.Visible = False
        '
        'lbl_CalPoint_8
        '
        Me.lbl_CalPoint_8.Location = New System.Drawing.Point(160, 215)
        Me.lbl_CalPoint_8.Name = "lbl_CalPoint_8"
        Me.lbl_CalPoint_8.Size = New System.Drawing.Size(20, 15)
        Me.lbl_CalPoint_8.TabIndex = 140
        Me.lbl_CalPoint_8.Text = "8"
        '
        'txb_CalPtConvVal_8
        '
        Me.txb_CalPtConvVal_8.Location = New System.Drawing.Point(182, 212)
        Me.txb_CalPtConvVal_8.Name = "txb_CalPtConvVal_8"
        Me.txb_CalPtConvVal_8.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtConvVal_8.TabIndex = 141
        Me.txb_CalPtConvVal_8.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'txb_CalPtMvVal_8
        '
        Me.txb_CalPtMvVal_8.Location = New System.Drawing.Point(298, 212)
        Me.txb_CalPtMvVal_8.Name = "txb_CalPtMvVal_8"
        Me.txb_CalPtMvVal_8.Size = New System.Drawing.Size(100, 18)
        Me.txb_CalPtMvVal_8.TabIndex = 142
        Me.txb_CalPtMvVal_8.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_ArrowCalPt
        '
        Me.lbl_ArrowCalPt.Location = New System.Drawing.Point(121, 60)
        Me.lbl_ArrowCalPt.Name = "lbl_ArrowCalPt"
        Me.lbl_ArrowCalPt.Size = New System.Drawing.Size(20, 15)
        Me.lbl_ArrowCalPt.TabIndex = 143
        Me.lbl_ArrowCalPt.Text = "◄"
        Me.lbl_ArrowCalPt.ForeColor = System.Drawing.Color.Red
        Me.lbl_ArrowCalPt.Visible = False
        '
        'lbl_CalErrorMark
        '
        Me.lbl_CalErrorMark.Location = New System.Drawing.Point(142, 60)
        Me.lbl_CalErrorMark.Name = "lbl_CalErrorMark"
        Me.lbl_CalErrorMark.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CalErrorMark.TabIndex = 144
        Me.lbl_CalErrorMark.Text = "X"
        Me.lbl_CalErrorMark.ForeColor = System.Drawing.Color.Red
        Me.lbl_CalErrorMark.Visible = False
        '
        'but_CalStart
        '
        Me.but_CalStart.Location = New System.Drawing.Point(432, 12)
        Me.but_CalStart.Name = "but_CalStart"
        Me.but_CalStart.Size = New System.Drawing.Size(120, 25)
        Me.but_CalStart.TabIndex = 145
        Me.but_CalStart.Tag = "_CalStart"
        Me.but_CalStart.Text = "_CalStart"
        Me.but_CalStart.UseVisualStyleBackColor = True
        '
        'but_CalZero
        '
        Me.but_CalZero.Location = New System.Drawing.Point(432, 12)
        Me.but_CalZero.Name = "but_CalZero"
        Me.but_CalZero.Size = New System.Drawing.Size(120, 25)
        Me.but_CalZero.TabIndex = 146
        Me.but_CalZero.Tag = "_CalZero"
        Me.but_CalZero.Text = "_CalZero"
        Me.but_CalZero.UseVisualStyleBackColor = True
        Me.but_CalZero.Visible = False
        '
        'but_CalCapture
        '
        Me.but_CalCapture.Location = New System.Drawing.Point(432, 12)
        Me.but_CalCapture.Name = "but_CalCapture"
        Me.but_CalCapture.Size = New System.Drawing.Size(120, 25)
        Me.but_CalCapture.TabIndex = 147
        Me.but_CalCapture.Tag = "_CalCapture"
        Me.but_CalCapture.Text = "_CalCapture"
        Me.but_CalCapture.UseVisualStyleBackColor = True
        Me.but_CalCapture.Visible = False
        '
        'but_CalBack
        '
        Me.but_CalBack.Location = New System.Drawing.Point(432, 44)
        Me.but_CalBack.Name = "but_CalBack"
        Me.but_CalBack.Size = New System.Drawing.Size(120, 25)
        Me.but_CalBack.TabIndex = 148
        Me.but_CalBack.Tag = "_Back"
        Me.but_CalBack.Text = "_Back"
        Me.but_CalBack.UseVisualStyleBackColor = True
        Me.but_CalBack.Visible = False
        '
        'but_CalAbort
        '
        Me.but_CalAbort.Location = New System.Drawing.Point(432, 76)
        Me.but_CalAbort.Name = "but_CalAbort"
        Me.but_CalAbort.Size = New System.Drawing.Size(120, 25)
        Me.but_CalAbort.TabIndex = 149
        Me.but_CalAbort.Tag = "_Abort"
        Me.but_CalAbort.Text = "_Abort"
        Me.but_CalAbort.UseVisualStyleBackColor = True
        Me.but_CalAbort.Visible = False
        '
        'but_CalNewZero
        '
        Me.but_CalNewZero.Location = New System.Drawing.Point(432, 108)
        Me.but_CalNewZero.Name = "but_CalNewZero"
        Me.but_CalNewZero.Size = New System.Drawing.Size(120, 25)
        Me.but_CalNewZero.TabIndex = 150
        Me.but_CalNewZero.Tag = "_NewZero"
        Me.but_CalNewZero.Text = "_NewZero"
        Me.but_CalNewZero.UseVisualStyleBackColor = True
        '
        'ckb_LiveUpdate
        '
        Me.ckb_LiveUpdate.Location = New System.Drawing.Point(432, 140)
        Me.ckb_LiveUpdate.Name = "ckb_LiveUpdate"
        Me.ckb_LiveUpdate.Size = New System.Drawing.Size(150, 20)
        Me.ckb_LiveUpdate.TabIndex = 151
        Me.ckb_LiveUpdate.Tag = "_LiveUpdate"
        Me.ckb_LiveUpdate.Text = "_LiveUpdate"
        Me.ckb_LiveUpdate.Visible = False
        Me.ckb_LiveUpdate.UseVisualStyleBackColor = True
        '
        'lbl_FilterCal
        '
        Me.lbl_FilterCal.Location = New System.Drawing.Point(432, 176)
        Me.lbl_FilterCal.Name = "lbl_FilterCal"
        Me.lbl_FilterCal.Size = New System.Drawing.Size(120, 15)
        Me.lbl_FilterCal.TabIndex = 152
        Me.lbl_FilterCal.Tag = "_Filter"
        Me.lbl_FilterCal.Text = "_Filter"
        '
        'cbx_FilterCal
        '
        Me.cbx_FilterCal.Location = New System.Drawing.Point(432, 194)
        Me.cbx_FilterCal.Name = "cbx_FilterCal"
        Me.cbx_FilterCal.Size = New System.Drawing.Size(120, 21)
        Me.cbx_FilterCal.TabIndex = 153
        Me.cbx_FilterCal.Enabled = False
        Me.cbx_FilterCal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'lbl_EquChannel
        '
        Me.lbl_EquChannel.Location = New System.Drawing.Point(28, 4)
        Me.lbl_EquChannel.Name = "lbl_EquChannel"
        Me.lbl_EquChannel.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquChannel.TabIndex = 154
        Me.lbl_EquChannel.Tag = "_Channel"
        Me.lbl_EquChannel.Text = "_Channel"
        '
        'lbl_EquAdcPoints
        '
        Me.lbl_EquAdcPoints.Location = New System.Drawing.Point(98, 4)
        Me.lbl_EquAdcPoints.Name = "lbl_EquAdcPoints"
        Me.lbl_EquAdcPoints.Size = New System.Drawing.Size(90, 15)
        Me.lbl_EquAdcPoints.TabIndex = 155
        Me.lbl_EquAdcPoints.Tag = "_AdcPoints"
        Me.lbl_EquAdcPoints.Text = "_AdcPoints"
        '
        'lbl_EquCoefficient
        '
        Me.lbl_EquCoefficient.Location = New System.Drawing.Point(164, 4)
        Me.lbl_EquCoefficient.Name = "lbl_EquCoefficient"
        Me.lbl_EquCoefficient.Size = New System.Drawing.Size(90, 15)
        Me.lbl_EquCoefficient.TabIndex = 156
        Me.lbl_EquCoefficient.Tag = "_Coefficient"
        Me.lbl_EquCoefficient.Text = "_Coefficient"
        '
        'pnl_EquChannels
        '
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquErrorMark)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquArrow)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff16)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_16)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu16)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh16)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff15)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_15)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu15)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh15)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff14)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_14)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu14)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh14)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff13)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_13)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu13)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh13)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff12)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_12)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu12)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh12)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff11)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_11)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu11)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh11)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff10)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_10)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu10)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh10)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff9)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_9)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu9)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh9)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff8)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_8)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu8)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh8)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff7)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_7)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu7)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh7)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff6)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_6)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu6)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh6)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff5)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_5)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu5)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh5)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff4)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_4)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu4)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh4)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff3)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_3)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu3)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh3)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff2)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_2)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu2)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh2)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_Coeff1)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquAdcPoints_1)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_CheckEqu1)
        Me.pnl_EquChannels.Controls.Add(Me.lbl_EquCh1)
        Me.pnl_EquChannels.Location = New System.Drawing.Point(8, 20)
        Me.pnl_EquChannels.Name = "pnl_EquChannels"
        Me.pnl_EquChannels.Size = New System.Drawing.Size(260, 258)
        Me.pnl_EquChannels.TabIndex = 157
        '
        'lbl_EquCh1
        '
        Me.lbl_EquCh1.Location = New System.Drawing.Point(20, 1)
        Me.lbl_EquCh1.Name = "lbl_EquCh1"
        Me.lbl_EquCh1.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh1.TabIndex = 158
        Me.lbl_EquCh1.Text = "1"
        '
        'lbl_CheckEqu1
        '
        Me.lbl_CheckEqu1.Location = New System.Drawing.Point(72, 1)
        Me.lbl_CheckEqu1.Name = "lbl_CheckEqu1"
        Me.lbl_CheckEqu1.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu1.TabIndex = 159
        Me.lbl_CheckEqu1.Text = "✔"
        Me.lbl_CheckEqu1.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu1.Visible = False
        '
        'lbl_EquAdcPoints_1
        '
        Me.lbl_EquAdcPoints_1.Location = New System.Drawing.Point(90, 1)
        Me.lbl_EquAdcPoints_1.Name = "lbl_EquAdcPoints_1"
        Me.lbl_EquAdcPoints_1.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_1.TabIndex = 160
        Me.lbl_EquAdcPoints_1.Text = ""
        Me.lbl_EquAdcPoints_1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff1
        '
        Me.lbl_Coeff1.Location = New System.Drawing.Point(156, 1)
        Me.lbl_Coeff1.Name = "lbl_Coeff1"
        Me.lbl_Coeff1.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff1.TabIndex = 161
        Me.lbl_Coeff1.Text = ""
        Me.lbl_Coeff1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh2
        '
        Me.lbl_EquCh2.Location = New System.Drawing.Point(20, 17)
        Me.lbl_EquCh2.Name = "lbl_EquCh2"
        Me.lbl_EquCh2.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh2.TabIndex = 162
        Me.lbl_EquCh2.Text = "2"
        '
        'lbl_CheckEqu2
        '
        Me.lbl_CheckEqu2.Location = New System.Drawing.Point(72, 17)
        Me.lbl_CheckEqu2.Name = "lbl_CheckEqu2"
        Me.lbl_CheckEqu2.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu2.TabIndex = 163
        Me.lbl_CheckEqu2.Text = "✔"
        Me.lbl_CheckEqu2.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu2.Visible = False
        '
        'lbl_EquAdcPoints_2
        '
        Me.lbl_EquAdcPoints_2.Location = New System.Drawing.Point(90, 17)
        Me.lbl_EquAdcPoints_2.Name = "lbl_EquAdcPoints_2"
        Me.lbl_EquAdcPoints_2.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_2.TabIndex = 164
        Me.lbl_EquAdcPoints_2.Text = ""
        Me.lbl_EquAdcPoints_2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff2
        '
        Me.lbl_Coeff2.Location = New System.Drawing.Point(156, 17)
        Me.lbl_Coeff2.Name = "lbl_Coeff2"
        Me.lbl_Coeff2.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff2.TabIndex = 165
        Me.lbl_Coeff2.Text = ""
        Me.lbl_Coeff2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh3
        '
        Me.lbl_EquCh3.Location = New System.Drawing.Point(20, 33)
        Me.lbl_EquCh3.Name = "lbl_EquCh3"
        Me.lbl_EquCh3.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh3.TabIndex = 166
        Me.lbl_EquCh3.Text = "3"
        '
        'lbl_CheckEqu3
        '
        Me.lbl_CheckEqu3.Location = New System.Drawing.Point(72, 33)
        Me.lbl_CheckEqu3.Name = "lbl_CheckEqu3"
        Me.lbl_CheckEqu3.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu3.TabIndex = 167
        Me.lbl_CheckEqu3.Text = "✔"
        Me.lbl_CheckEqu3.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu3.Visible = False
        '
        'lbl_EquAdcPoints_3
        '
        Me.lbl_EquAdcPoints_3.Location = New System.Drawing.Point(90, 33)
        Me.lbl_EquAdcPoints_3.Name = "lbl_EquAdcPoints_3"
        Me.lbl_EquAdcPoints_3.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_3.TabIndex = 168
        Me.lbl_EquAdcPoints_3.Text = ""
        Me.lbl_EquAdcPoints_3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff3
        '
        Me.lbl_Coeff3.Location = New System.Drawing.Point(156, 33)
        Me.lbl_Coeff3.Name = "lbl_Coeff3"
        Me.lbl_Coeff3.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff3.TabIndex = 169
        Me.lbl_Coeff3.Text = ""
        Me.lbl_Coeff3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh4
        '
        Me.lbl_EquCh4.Location = New System.Drawing.Point(20, 49)
        Me.lbl_EquCh4.Name = "lbl_EquCh4"
        Me.lbl_EquCh4.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh4.TabIndex = 170
        Me.lbl_EquCh4.Text = "4"
        '
        'lbl_CheckEqu4
        '
        Me.lbl_CheckEqu4.Location = New System.Drawing.Point(72, 49)
        Me.lbl_CheckEqu4.Name = "lbl_CheckEqu4"
        Me.lbl_CheckEqu4.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu4.TabIndex = 171
        Me.lbl_CheckEqu4.Text = "✔"
        Me.lbl_CheckEqu4.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu4.Visible = False
        '
        'lbl_EquAdcPoints_4
        '
        Me.lbl_EquAdcPoints_4.Location = New System.Drawing.Point(90, 49)
        Me.lbl_EquAdcPoints_4.Name = "lbl_EquAdcPoints_4"
        Me.lbl_EquAdcPoints_4.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_4.TabIndex = 172
        Me.lbl_EquAdcPoints_4.Text = ""
        Me.lbl_EquAdcPoints_4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff4
        '
        Me.lbl_Coeff4.Location = New System.Drawing.Point(156, 49)
        Me.lbl_Coeff4.Name = "lbl_Coeff4"
        Me.lbl_Coeff4.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff4.TabIndex = 173
        Me.lbl_Coeff4.Text = ""
        Me.lbl_Coeff4.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh5
        '
        Me.lbl_EquCh5.Location = New System.Drawing.Point(20, 65)
        Me.lbl_EquCh5.Name = "lbl_EquCh5"
        Me.lbl_EquCh5.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh5.TabIndex = 174
        Me.lbl_EquCh5.Text = "5"
        '
        'lbl_CheckEqu5
        '
        Me.lbl_CheckEqu5.Location = New System.Drawing.Point(72, 65)
        Me.lbl_CheckEqu5.Name = "lbl_CheckEqu5"
        Me.lbl_CheckEqu5.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu5.TabIndex = 175
        Me.lbl_CheckEqu5.Text = "✔"
        Me.lbl_CheckEqu5.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu5.Visible = False
        '
        'lbl_EquAdcPoints_5
        '
        Me.lbl_EquAdcPoints_5.Location = New System.Drawing.Point(90, 65)
        Me.lbl_EquAdcPoints_5.Name = "lbl_EquAdcPoints_5"
        Me.lbl_EquAdcPoints_5.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_5.TabIndex = 176
        Me.lbl_EquAdcPoints_5.Text = ""
        Me.lbl_EquAdcPoints_5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff5
        '
        Me.lbl_Coeff5.Location = New System.Drawing.Point(156, 65)
        Me.lbl_Coeff5.Name = "lbl_Coeff5"
        Me.lbl_Coeff5.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff5.TabIndex = 177
        Me.lbl_Coeff5.Text = ""
        Me.lbl_Coeff5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh6
        '
        Me.lbl_EquCh6.Location = New System.Drawing.Point(20, 81)
        Me.lbl_EquCh6.Name = "lbl_EquCh6"
        Me.lbl_EquCh6.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh6.TabIndex = 178
        Me.lbl_EquCh6.Text = "6"
        '
        'lbl_CheckEqu6
        '
        Me.lbl_CheckEqu6.Location = New System.Drawing.Point(72, 81)
        Me.lbl_CheckEqu6.Name = "lbl_CheckEqu6"
        Me.lbl_CheckEqu6.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu6.TabIndex = 179
        Me.lbl_CheckEqu6.Text = "✔"
        Me.lbl_CheckEqu6.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu6.Visible = False
        '
        'lbl_EquAdcPoints_6
        '
        Me.lbl_EquAdcPoints_6.Location = New System.Drawing.Point(90, 81)
        Me.lbl_EquAdcPoints_6.Name = "lbl_EquAdcPoints_6"
        Me.lbl_EquAdcPoints_6.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_6.TabIndex = 180
        Me.lbl_EquAdcPoints_6.Text = ""
        Me.lbl_EquAdcPoints_6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff6
        '
        Me.lbl_Coeff6.Location = New System.Drawing.Point(156, 81)
        Me.lbl_Coeff6.Name = "lbl_Coeff6"
        Me.lbl_Coeff6.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff6.TabIndex = 181
        Me.lbl_Coeff6.Text = ""
        Me.lbl_Coeff6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh7
        '
        Me.lbl_EquCh7.Location = New System.Drawing.Point(20, 97)
        Me.lbl_EquCh7.Name = "lbl_EquCh7"
        Me.lbl_EquCh7.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh7.TabIndex = 182
        Me.lbl_EquCh7.Text = "7"
        '
        'lbl_CheckEqu7
        '
        Me.lbl_CheckEqu7.Location = New System.Drawing.Point(72, 97)
        Me.lbl_CheckEqu7.Name = "lbl_CheckEqu7"
        Me.lbl_CheckEqu7.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu7.TabIndex = 183
        Me.lbl_CheckEqu7.Text = "✔"
        Me.lbl_CheckEqu7.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu7.Visible = False
        '
        'lbl_EquAdcPoints_7
        '
        Me.lbl_EquAdcPoints_7.Location = New System.Drawing.Point(90, 97)
        Me.lbl_EquAdcPoints_7.Name = "lbl_EquAdcPoints_7"
        Me.lbl_EquAdcPoints_7.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_7.TabIndex = 184
        Me.lbl_EquAdcPoints_7.Text = ""
        Me.lbl_EquAdcPoints_7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff7
        '
        Me.lbl_Coeff7.Location = New System.Drawing.Point(156, 97)
        Me.lbl_Coeff7.Name = "lbl_Coeff7"
        Me.lbl_Coeff7.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff7.TabIndex = 185
        Me.lbl_Coeff7.Text = ""
        Me.lbl_Coeff7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh8
        '
        Me.lbl_EquCh8.Location = New System.Drawing.Point(20, 113)
        Me.lbl_EquCh8.Name = "lbl_EquCh8"
        Me.lbl_EquCh8.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh8.TabIndex = 186
        Me.lbl_EquCh8.Text = "8"
        '
        'lbl_CheckEqu8
        '
        Me.lbl_CheckEqu8.Location = New System.Drawing.Point(72, 113)
        Me.lbl_CheckEqu8.Name = "lbl_CheckEqu8"
        Me.lbl_CheckEqu8.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu8.TabIndex = 187
        Me.lbl_CheckEqu8.Text = "✔"
        Me.lbl_CheckEqu8.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu8.Visible = False
        '
        'lbl_EquAdcPoints_8
        '
        Me.lbl_EquAdcPoints_8.Location = New System.Drawing.Point(90, 113)
        Me.lbl_EquAdcPoints_8.Name = "lbl_EquAdcPoints_8"
        Me.lbl_EquAdcPoints_8.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_8.TabIndex = 188
        Me.lbl_EquAdcPoints_8.Text = ""
        Me.lbl_EquAdcPoints_8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff8
        '
        Me.lbl_Coeff8.Location = New System.Drawing.Point(156, 113)
        Me.lbl_Coeff8.Name = "lbl_Coeff8"
        Me.lbl_Coeff8.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff8.TabIndex = 189
        Me.lbl_Coeff8.Text = ""
        Me.lbl_Coeff8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh9
        '
        Me.lbl_EquCh9.Location = New System.Drawing.Point(20, 129)
        Me.lbl_EquCh9.Name = "lbl_EquCh9"
        Me.lbl_EquCh9.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh9.TabIndex = 190
        Me.lbl_EquCh9.Text = "9"
        '
        'lbl_CheckEqu9
        '
        Me.lbl_CheckEqu9.Location = New System.Drawing.Point(72, 129)
        Me.lbl_CheckEqu9.Name = "lbl_CheckEqu9"
        Me.lbl_CheckEqu9.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu9.TabIndex = 191
        Me.lbl_CheckEqu9.Text = "✔"
        Me.lbl_CheckEqu9.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu9.Visible = False
        '
        'lbl_EquAdcPoints_9
        '
        Me.lbl_EquAdcPoints_9.Location = New System.Drawing.Point(90, 129)
        Me.lbl_EquAdcPoints_9.Name = "lbl_EquAdcPoints_9"
        Me.lbl_EquAdcPoints_9.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_9.TabIndex = 192
        Me.lbl_EquAdcPoints_9.Text = ""
        Me.lbl_EquAdcPoints_9.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff9
        '
        Me.lbl_Coeff9.Location = New System.Drawing.Point(156, 129)
        Me.lbl_Coeff9.Name = "lbl_Coeff9"
        Me.lbl_Coeff9.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff9.TabIndex = 193
        Me.lbl_Coeff9.Text = ""
        Me.lbl_Coeff9.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh10
        '
        Me.lbl_EquCh10.Location = New System.Drawing.Point(20, 145)
        Me.lbl_EquCh10.Name = "lbl_EquCh10"
        Me.lbl_EquCh10.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh10.TabIndex = 194
        Me.lbl_EquCh10.Text = "10"
        '
        'lbl_CheckEqu10
        '
        Me.lbl_CheckEqu10.Location = New System.Drawing.Point(72, 145)
        Me.lbl_CheckEqu10.Name = "lbl_CheckEqu10"
        Me.lbl_CheckEqu10.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu10.TabIndex = 195
        Me.lbl_CheckEqu10.Text = "✔"
        Me.lbl_CheckEqu10.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu10.Visible = False
        '
        'lbl_EquAdcPoints_10
        '
        Me.lbl_EquAdcPoints_10.Location = New System.Drawing.Point(90, 145)
        Me.lbl_EquAdcPoints_10.Name = "lbl_EquAdcPoints_10"
        Me.lbl_EquAdcPoints_10.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_10.TabIndex = 196
        Me.lbl_EquAdcPoints_10.Text = ""
        Me.lbl_EquAdcPoints_10.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff10
        '
        Me.lbl_Coeff10.Location = New System.Drawing.Point(156, 145)
        Me.lbl_Coeff10.Name = "lbl_Coeff10"
        Me.lbl_Coeff10.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff10.TabIndex = 197
        Me.lbl_Coeff10.Text = ""
        Me.lbl_Coeff10.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh11
        '
        Me.lbl_EquCh11.Location = New System.Drawing.Point(20, 161)
        Me.lbl_EquCh11.Name = "lbl_EquCh11"
        Me.lbl_EquCh11.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh11.TabIndex = 198
        Me.lbl_EquCh11.Text = "11"
        '
        'lbl_CheckEqu11
        '
        Me.lbl_CheckEqu11.Location = New System.Drawing.Point(72, 161)
        Me.lbl_CheckEqu11.Name = "lbl_CheckEqu11"
        Me.lbl_CheckEqu11.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu11.TabIndex = 199
        Me.lbl_CheckEqu11.Text = "✔"
        Me.lbl_CheckEqu11.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu11.Visible = False
        '
        'lbl_EquAdcPoints_11
        '
        Me.lbl_EquAdcPoints_11.Location = New System.Drawing.Point(90, 161)
        Me.lbl_EquAdcPoints_11.Name = "lbl_EquAdcPoints_11"
        Me.lbl_EquAdcPoints_11.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_11.TabIndex = 200
        Me.lbl_EquAdcPoints_11.Text = ""
        Me.lbl_EquAdcPoints_11.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff11
        '
        Me.lbl_Coeff11.Location = New System.Drawing.Point(156, 161)
        Me.lbl_Coeff11.Name = "lbl_Coeff11"
        Me.lbl_Coeff11.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff11.TabIndex = 201
        Me.lbl_Coeff11.Text = ""
        Me.lbl_Coeff11.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh12
        '
        Me.lbl_EquCh12.Location = New System.Drawing.Point(20, 177)
        Me.lbl_EquCh12.Name = "lbl_EquCh12"
        Me.lbl_EquCh12.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh12.TabIndex = 202
        Me.lbl_EquCh12.Text = "12"
        '
        'lbl_CheckEqu12
        '
        Me.lbl_CheckEqu12.Location = New System.Drawing.Point(72, 177)
        Me.lbl_CheckEqu12.Name = "lbl_CheckEqu12"
        Me.lbl_CheckEqu12.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu12.TabIndex = 203
        Me.lbl_CheckEqu12.Text = "✔"
        Me.lbl_CheckEqu12.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu12.Visible = False
        '
        'lbl_EquAdcPoints_12
        '
        Me.lbl_EquAdcPoints_12.Location = New System.Drawing.Point(90, 177)
        Me.lbl_EquAdcPoints_12.Name = "lbl_EquAdcPoints_12"
        Me.lbl_EquAdcPoints_12.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_12.TabIndex = 204
        Me.lbl_EquAdcPoints_12.Text = ""
        Me.lbl_EquAdcPoints_12.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff12
        '
        Me.lbl_Coeff12.Location = New System.Drawing.Point(156, 177)
        Me.lbl_Coeff12.Name = "lbl_Coeff12"
        Me.lbl_Coeff12.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff12.TabIndex = 205
        Me.lbl_Coeff12.Text = ""
        Me.lbl_Coeff12.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh13
        '
        Me.lbl_EquCh13.Location = New System.Drawing.Point(20, 193)
        Me.lbl_EquCh13.Name = "lbl_EquCh13"
        Me.lbl_EquCh13.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh13.TabIndex = 206
        Me.lbl_EquCh13.Text = "13"
        '
        'lbl_CheckEqu13
        '
        Me.lbl_CheckEqu13.Location = New System.Drawing.Point(72, 193)
        Me.lbl_CheckEqu13.Name = "lbl_CheckEqu13"
        Me.lbl_CheckEqu13.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu13.TabIndex = 207
        Me.lbl_CheckEqu13.Text = "✔"
        Me.lbl_CheckEqu13.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu13.Visible = False
        '
        'lbl_EquAdcPoints_13
        '
        Me.lbl_EquAdcPoints_13.Location = New System.Drawing.Point(90, 193)
        Me.lbl_EquAdcPoints_13.Name = "lbl_EquAdcPoints_13"
        Me.lbl_EquAdcPoints_13.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_13.TabIndex = 208
        Me.lbl_EquAdcPoints_13.Text = ""
        Me.lbl_EquAdcPoints_13.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff13
        '
        Me.lbl_Coeff13.Location = New System.Drawing.Point(156, 193)
        Me.lbl_Coeff13.Name = "lbl_Coeff13"
        Me.lbl_Coeff13.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff13.TabIndex = 209
        Me.lbl_Coeff13.Text = ""
        Me.lbl_Coeff13.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh14
        '
        Me.lbl_EquCh14.Location = New System.Drawing.Point(20, 209)
        Me.lbl_EquCh14.Name = "lbl_EquCh14"
        Me.lbl_EquCh14.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh14.TabIndex = 210
        Me.lbl_EquCh14.Text = "14"
        '
        'lbl_CheckEqu14
        '
        Me.lbl_CheckEqu14.Location = New System.Drawing.Point(72, 209)
        Me.lbl_CheckEqu14.Name = "lbl_CheckEqu14"
        Me.lbl_CheckEqu14.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu14.TabIndex = 211
        Me.lbl_CheckEqu14.Text = "✔"
        Me.lbl_CheckEqu14.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu14.Visible = False
        '
        'lbl_EquAdcPoints_14
        '
        Me.lbl_EquAdcPoints_14.Location = New System.Drawing.Point(90, 209)
        Me.lbl_EquAdcPoints_14.Name = "lbl_EquAdcPoints_14"
        Me.lbl_EquAdcPoints_14.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_14.TabIndex = 212
        Me.lbl_EquAdcPoints_14.Text = ""
        Me.lbl_EquAdcPoints_14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff14
        '
        Me.lbl_Coeff14.Location = New System.Drawing.Point(156, 209)
        Me.lbl_Coeff14.Name = "lbl_Coeff14"
        Me.lbl_Coeff14.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff14.TabIndex = 213
        Me.lbl_Coeff14.Text = ""
        Me.lbl_Coeff14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh15
        '
        Me.lbl_EquCh15.Location = New System.Drawing.Point(20, 225)
        Me.lbl_EquCh15.Name = "lbl_EquCh15"
        Me.lbl_EquCh15.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh15.TabIndex = 214
        Me.lbl_EquCh15.Text = "15"
        '
        'lbl_CheckEqu15
        '
        Me.lbl_CheckEqu15.Location = New System.Drawing.Point(72, 225)
        Me.lbl_CheckEqu15.Name = "lbl_CheckEqu15"
        Me.lbl_CheckEqu15.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu15.TabIndex = 215
        Me.lbl_CheckEqu15.Text = "✔"
        Me.lbl_CheckEqu15.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu15.Visible = False
        '
        'lbl_EquAdcPoints_15
        '
        Me.lbl_EquAdcPoints_15.Location = New System.Drawing.Point(90, 225)
        Me.lbl_EquAdcPoints_15.Name = "lbl_EquAdcPoints_15"
        Me.lbl_EquAdcPoints_15.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_15.TabIndex = 216
        Me.lbl_EquAdcPoints_15.Text = ""
        Me.lbl_EquAdcPoints_15.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff15
        '
        Me.lbl_Coeff15.Location = New System.Drawing.Point(156, 225)
        Me.lbl_Coeff15.Name = "lbl_Coeff15"
        Me.lbl_Coeff15.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff15.TabIndex = 217
        Me.lbl_Coeff15.Text = ""
        Me.lbl_Coeff15.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquCh16
        '
        Me.lbl_EquCh16.Location = New System.Drawing.Point(20, 241)
        Me.lbl_EquCh16.Name = "lbl_EquCh16"
        Me.lbl_EquCh16.Size = New System.Drawing.Size(50, 15)
        Me.lbl_EquCh16.TabIndex = 218
        Me.lbl_EquCh16.Text = "16"
        '
        'lbl_CheckEqu16
        '
        Me.lbl_CheckEqu16.Location = New System.Drawing.Point(72, 241)
        Me.lbl_CheckEqu16.Name = "lbl_CheckEqu16"
        Me.lbl_CheckEqu16.Size = New System.Drawing.Size(16, 15)
        Me.lbl_CheckEqu16.TabIndex = 219
        Me.lbl_CheckEqu16.Text = "✔"
        Me.lbl_CheckEqu16.ForeColor = System.Drawing.Color.Green
        Me.lbl_CheckEqu16.Visible = False
        '
        'lbl_EquAdcPoints_16
        '
        Me.lbl_EquAdcPoints_16.Location = New System.Drawing.Point(90, 241)
        Me.lbl_EquAdcPoints_16.Name = "lbl_EquAdcPoints_16"
        Me.lbl_EquAdcPoints_16.Size = New System.Drawing.Size(80, 15)
        Me.lbl_EquAdcPoints_16.TabIndex = 220
        Me.lbl_EquAdcPoints_16.Text = ""
        Me.lbl_EquAdcPoints_16.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_Coeff16
        '
        Me.lbl_Coeff16.Location = New System.Drawing.Point(156, 241)
        Me.lbl_Coeff16.Name = "lbl_Coeff16"
        Me.lbl_Coeff16.Size = New System.Drawing.Size(80, 15)
        Me.lbl_Coeff16.TabIndex = 221
        Me.lbl_Coeff16.Text = ""
        Me.lbl_Coeff16.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lbl_EquArrow
        '
        Me.lbl_EquArrow.Location = New System.Drawing.Point(0, 0)
        Me.lbl_EquArrow.Name = "lbl_EquArrow"
        Me.lbl_EquArrow.Size = New System.Drawing.Size(20, 15)
        Me.lbl_EquArrow.TabIndex = 222
        Me.lbl_EquArrow.Text = "►"
        Me.lbl_EquArrow.ForeColor = System.Drawing.Color.Red
        Me.lbl_EquArrow.Visible = False
        '
        'lbl_EquErrorMark
        '
        Me.lbl_EquErrorMark.Location = New System.Drawing.Point(72, 0)
        Me.lbl_EquErrorMark.Name = "lbl_EquErrorMark"
        Me.lbl_EquErrorMark.Size = New System.Drawing.Size(16, 15)
        Me.lbl_EquErrorMark.TabIndex = 223
        Me.lbl_EquErrorMark.Text = "X"
        Me.lbl_EquErrorMark.ForeColor = System.Drawing.Color.Red
        Me.lbl_EquErrorMark.Visible = False
        '
        'but_EquStart
        '
        Me.but_EquStart.Location = New System.Drawing.Point(432, 12)
        Me.but_EquStart.Name = "but_EquStart"
        Me.but_EquStart.Size = New System.Drawing.Size(120, 25)
        Me.but_EquStart.TabIndex = 224
        Me.but_EquStart.Tag = "_EquStart"
        Me.but_EquStart.Text = "_EquStart"
        Me.but_EquStart.UseVisualStyleBackColor = True
        '
        'but_EquZero
        '
        Me.but_EquZero.Location = New System.Drawing.Point(432, 12)
        Me.but_EquZero.Name = "but_EquZero"
        Me.but_EquZero.Size = New System.Drawing.Size(120, 25)
        Me.but_EquZero.TabIndex = 225
        Me.but_EquZero.Tag = "_EquZero"
        Me.but_EquZero.Text = "_EquZero"
        Me.but_EquZero.UseVisualStyleBackColor = True
        Me.but_EquZero.Visible = False
        '
        'but_EquCapture
        '
        Me.but_EquCapture.Location = New System.Drawing.Point(432, 12)
        Me.but_EquCapture.Name = "but_EquCapture"
        Me.but_EquCapture.Size = New System.Drawing.Size(120, 25)
        Me.but_EquCapture.TabIndex = 226
        Me.but_EquCapture.Tag = "_EquCapture"
        Me.but_EquCapture.Text = "_EquCapture"
        Me.but_EquCapture.UseVisualStyleBackColor = True
        Me.but_EquCapture.Visible = False
        '
        'but_EquAbort
        '
        Me.but_EquAbort.Location = New System.Drawing.Point(432, 44)
        Me.but_EquAbort.Name = "but_EquAbort"
        Me.but_EquAbort.Size = New System.Drawing.Size(120, 25)
        Me.but_EquAbort.TabIndex = 227
        Me.but_EquAbort.Tag = "_Abort"
        Me.but_EquAbort.Text = "_Abort"
        Me.but_EquAbort.UseVisualStyleBackColor = True
        Me.but_EquAbort.Visible = False
        '
        'but_EquBackToZero
        '
        Me.but_EquBackToZero.Location = New System.Drawing.Point(432, 76)
        Me.but_EquBackToZero.Name = "but_EquBackToZero"
        Me.but_EquBackToZero.Size = New System.Drawing.Size(120, 25)
        Me.but_EquBackToZero.TabIndex = 228
        Me.but_EquBackToZero.Tag = "_BackToZero"
        Me.but_EquBackToZero.Text = "_BackToZero"
        Me.but_EquBackToZero.UseVisualStyleBackColor = True
        Me.but_EquBackToZero.Visible = False
        '
        'lbl_FilterEqu
        '
        Me.lbl_FilterEqu.Location = New System.Drawing.Point(432, 176)
        Me.lbl_FilterEqu.Name = "lbl_FilterEqu"
        Me.lbl_FilterEqu.Size = New System.Drawing.Size(120, 15)
        Me.lbl_FilterEqu.TabIndex = 229
        Me.lbl_FilterEqu.Tag = "_Filter"
        Me.lbl_FilterEqu.Text = "_Filter"
        '
        'cbx_FilterEqu
        '
        Me.cbx_FilterEqu.Location = New System.Drawing.Point(432, 194)
        Me.cbx_FilterEqu.Name = "cbx_FilterEqu"
        Me.cbx_FilterEqu.Size = New System.Drawing.Size(120, 21)
        Me.cbx_FilterEqu.TabIndex = 230
        Me.cbx_FilterEqu.Enabled = False
        Me.cbx_FilterEqu.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        '
        'pnl_Message
        '
        Me.pnl_Message.Controls.Add(Me.txb_Message)
        Me.pnl_Message.Location = New System.Drawing.Point(4, 410)
        Me.pnl_Message.Name = "pnl_Message"
        Me.pnl_Message.Size = New System.Drawing.Size(360, 56)
        Me.pnl_Message.TabIndex = 231
        '
        'txb_Message
        '
        Me.txb_Message.Location = New System.Drawing.Point(0, 0)
        Me.txb_Message.Name = "txb_Message"
        Me.txb_Message.Size = New System.Drawing.Size(360, 56)
        Me.txb_Message.TabIndex = 232
        Me.txb_Message.Multiline = True
        Me.txb_Message.ReadOnly = True
        Me.txb_Message.TabStop = False
        '
        'but_Tongue
        '
        Me.but_Tongue.Location = New System.Drawing.Point(368, 410)
        Me.but_Tongue.Name = "but_Tongue"
        Me.but_Tongue.Size = New System.Drawing.Size(64, 25)
        Me.but_Tongue.TabIndex = 233
        Me.but_Tongue.Tag = "_Language"
        Me.but_Tongue.Text = "_Language"
        Me.but_Tongue.UseVisualStyleBackColor = True
        '
        'but_ExportXml
        '
        Me.but_ExportXml.Location = New System.Drawing.Point(436, 410)
        Me.but_ExportXml.Name = "but_ExportXml"
        Me.but_ExportXml.Size = New System.Drawing.Size(64, 25)
        Me.but_ExportXml.TabIndex = 234
        Me.but_ExportXml.Tag = "_ExportXml"
        Me.but_ExportXml.Text = "_ExportXml"
        Me.but_ExportXml.UseVisualStyleBackColor = True
        '
        'but_ImportXml
        '
        Me.but_ImportXml.Location = New System.Drawing.Point(504, 410)
        Me.but_ImportXml.Name = "but_ImportXml"
        Me.but_ImportXml.Size = New System.Drawing.Size(64, 25)
        Me.but_ImportXml.TabIndex = 235
        Me.but_ImportXml.Tag = "_ImportXml"
        Me.but_ImportXml.Text = "_ImportXml"
        Me.but_ImportXml.UseVisualStyleBackColor = True
        '
        'but_Exit
        '
        Me.but_Exit.Location = New System.Drawing.Point(572, 410)
        Me.but_Exit.Name = "but_Exit"
        Me.but_Exit.Size = New System.Drawing.Size(56, 25)
        Me.but_Exit.TabIndex = 236
        Me.but_Exit.Tag = "_Exit"
        Me.but_Exit.Text = "_Exit"
        Me.but_Exit.UseVisualStyleBackColor = True
        '
        'pan_CompanyLogo
        '
        Me.pan_CompanyLogo.Controls.Add(Me.pcb_CompanyLogo)
        Me.pan_CompanyLogo.Location = New System.Drawing.Point(368, 438)
        Me.pan_CompanyLogo.Name = "pan_CompanyLogo"
        Me.pan_CompanyLogo.Size = New System.Drawing.Size(200, 28)
        Me.pan_CompanyLogo.TabIndex = 237
        '
        'pcb_CompanyLogo
        '
        Me.pcb_CompanyLogo.Location = New System.Drawing.Point(0, 0)
        Me.pcb_CompanyLogo.Name = "pcb_CompanyLogo"
        Me.pcb_CompanyLogo.Size = New System.Drawing.Size(200, 28)
        Me.pcb_CompanyLogo.TabIndex = 238
        Me.pcb_CompanyLogo.Image = CType(resources.GetObject("pcb_CompanyLogo.Image"), System.Drawing.Image)
        Me.pcb_CompanyLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pcb_CompanyLogo.TabStop = False
        '
        'pbx_Legal
        '
        Me.pbx_Legal.Location = New System.Drawing.Point(572, 438)
        Me.pbx_Legal.Name = "pbx_Legal"
        Me.pbx_Legal.Size = New System.Drawing.Size(56, 28)
        Me.pbx_Legal.TabIndex = 239
        Me.pbx_Legal.Image = CType(resources.GetObject("pbx_Legal.Image"), System.Drawing.Image)
        Me.pbx_Legal.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbx_Legal.Visible = False
        Me.pbx_Legal.TabStop = False
        '
        'tmr_Tick, tmr_MsgBlink, tmr_MsgRestore
        '
        Me.tmr_Tick.Interval = 100
        Me.tmr_MsgBlink.Interval = 650
        Me.tmr_MsgRestore.Interval = 3000
        '
        'CaToolForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(632, 470)
        Me.Controls.Add(Me.pbx_Legal)
        Me.Controls.Add(Me.pan_CompanyLogo)
        Me.Controls.Add(Me.but_Exit)
        Me.Controls.Add(Me.but_ImportXml)
        Me.Controls.Add(Me.but_ExportXml)
        Me.Controls.Add(Me.but_Tongue)
        Me.Controls.Add(Me.pnl_Message)
        Me.Controls.Add(Me.tbc_Pages)
        Me.Controls.Add(Me.gbx_ActivePlatform)
        Me.Controls.Add(Me.gbx_CommParms)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "CaToolForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Calibration Tool"
        Me.pan_CompanyLogo.ResumeLayout(False)
        Me.pan_CompanyLogo.PerformLayout()
        Me.pnl_Message.ResumeLayout(False)
        Me.pnl_Message.PerformLayout()
        Me.pnl_EquChannels.ResumeLayout(False)
        Me.pnl_EquChannels.PerformLayout()
        Me.gbx_Calibration.ResumeLayout(False)
        Me.gbx_Calibration.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.gbx_Ranges.ResumeLayout(False)
        Me.gbx_Ranges.PerformLayout()
        Me.gbx_Platform.ResumeLayout(False)
        Me.gbx_Platform.PerformLayout()
        Me.gbx_Settings.ResumeLayout(False)
        Me.gbx_Settings.PerformLayout()
        Me.gbx_Instrument.ResumeLayout(False)
        Me.gbx_Instrument.PerformLayout()
        Me.tbp_Equalization.ResumeLayout(False)
        Me.tbp_Calibration.ResumeLayout(False)
        Me.tbp_Settings.ResumeLayout(False)
        Me.tbc_Pages.ResumeLayout(False)
        Me.gbx_ActivePlatform.ResumeLayout(False)
        Me.gbx_ActivePlatform.PerformLayout()
        Me.gbx_CommParms.ResumeLayout(False)
        Me.gbx_CommParms.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
