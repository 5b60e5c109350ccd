Partial Class CaToolForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents lbl_CheckEqu13 As System.Windows.Forms.Label
    Friend WithEvents lbl_CheckEqu12 As System.Windows.Forms.Label
    Friend WithEvents lbl_CheckEqu11 As System.Windows.Forms.Label
    Friend WithEvents lbl_EquArrow As System.Windows.Forms.Label
    Friend WithEvents but_EquCapture As System.Windows.Forms.Button
    Friend WithEvents but_EquAbort As System.Windows.Forms.Button
    Friend WithEvents but_EquZero As System.Windows.Forms.Button
    Friend WithEvents pnl_EquChannels As System.Windows.Forms.Panel
    Friend WithEvents ckb_Connect As System.Windows.Forms.CheckBox
    Friend WithEvents gbx_Platform As System.Windows.Forms.GroupBox
    Friend WithEvents cbx_DigitalCellBrand As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_DigitalCellBrand As System.Windows.Forms.Label
    Friend WithEvents cbx_ChannelCount As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_SelectPlatform As System.Windows.Forms.Label
    Friend WithEvents cbx_PlatformSelect As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_NumberOfChannels As System.Windows.Forms.Label
    Friend WithEvents cbx_RangeCount As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_NumRanges As System.Windows.Forms.Label
    Friend WithEvents cbx_PlatformType As System.Windows.Forms.ComboBox
    Friend WithEvents gbx_CommParms As System.Windows.Forms.GroupBox
    Friend WithEvents lbl_ChannelNo As System.Windows.Forms.Label
    Friend WithEvents lbl_ErrorChannelNo As System.Windows.Forms.Label
    Friend WithEvents gbx_Instrument As System.Windows.Forms.GroupBox
    Friend WithEvents gbx_Settings As System.Windows.Forms.GroupBox
    Friend WithEvents lbl_UserZoneG As System.Windows.Forms.Label
    Friend WithEvents txb_CalZoneG As System.Windows.Forms.TextBox
    Friend WithEvents txb_UseZoneG As System.Windows.Forms.TextBox
    Friend WithEvents lbl_PlatformType As System.Windows.Forms.Label
    Friend WithEvents but_Transmit As System.Windows.Forms.Button
    Friend WithEvents but_Receive As System.Windows.Forms.Button
    Friend WithEvents lbl_CalErrorMark As System.Windows.Forms.Label
    Friend WithEvents lbl_EquErrorMark As System.Windows.Forms.Label
    Friend WithEvents but_SaveOnInstrument As System.Windows.Forms.Button
    Friend WithEvents pnl_Message As System.Windows.Forms.Panel
    Friend WithEvents tmr_MsgBlink As System.Windows.Forms.Timer
    Friend WithEvents but_CalZero As System.Windows.Forms.Button

    Friend WithEvents lbl_SerialNumber_Value As System.Windows.Forms.Label
    Friend WithEvents lbl_HardwareID_Value As System.Windows.Forms.Label
    Friend WithEvents lbl_SerialNumber As System.Windows.Forms.Label
    Friend WithEvents lbl_HardwareID As System.Windows.Forms.Label
    Friend WithEvents lbl_ApplicationVer_Value As System.Windows.Forms.Label
    Friend WithEvents lbl_ApplicationVer As System.Windows.Forms.Label
    Friend WithEvents cbx_DisplayChannel As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_DisplayChannel As System.Windows.Forms.Label
    Friend WithEvents cbx_PlatformCount As System.Windows.Forms.ComboBox
    Friend WithEvents lbl_NumberOfPlatforms As System.Windows.Forms.Label
    Friend WithEvents lbl_CalAdcPoints As System.Windows.Forms.Label
    Friend WithEvents cbx_CalPointCount As System.Windows.Forms.ComboBox
    Friend WithEvents pcb_LedCalibrated As System.Windows.Forms.PictureBox
    Friend WithEvents lbl_CalibratedPlatform As System.Windows.Forms.Label
    Friend WithEvents pcb_LedMotion As System.Windows.Forms.PictureBox
    Friend WithEvents lbl_Motion As System.Windows.Forms.Label
    Friend WithEvents pcb_LedError As System.Windows.Forms.PictureBox
    Friend WithEvents pcb_LedOverload As System.Windows.Forms.PictureBox
    Friend WithEvents pcb_LedZero As System.Windows.Forms.PictureBox
    Friend WithEvents lbl_Error As System.Windows.Forms.Label

End Class
