' Event handlers for the calibration form. Division and filter combos write the chosen values into
' m_SetupDataEdited for the selected platform and then call UpdateTouchedValues. The filter choice
' is mirrored across cbx_Filter, cbx_FilterEqu and cbx_FilterCal, and the two mirrors also send
' RATE and TRIM to the instrument. The gravity zone and calibration point text boxes are checked
' in Validating, stored in Validated or LostFocus, and reverted step by step on Escape. Several
' handlers read the sender's Enabled flag as a switch, so code can disable a control while it sets
' the selection and keep the handler from acting.
Partial Public Class CaToolForm
    Inherits System.Windows.Forms.Form

#Region "Fields"
#End Region

    Private Sub Div_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbx_Div1.SelectedIndexChanged, cbx_Div2.SelectedIndexChanged, cbx_Div3.SelectedIndexChanged
        ' A selection change made while the combo is disabled is ignored, so setting the index
        ' from code does not count as an edit.
        If CBool(sender.Enabled) = True Then
            Dim DivIdx As Integer

            ' A name outside the three listed leaves DivIdx at its default of 0.
            Select Case sender.Name
                Case "cbx_Div1" : DivIdx = 0
                Case "cbx_Div2" : DivIdx = 1
                Case "cbx_Div3" : DivIdx = 2
            End Select

            m_SetupDataEdited.Div(PlatformSelectedIdx, DivIdx) = Text2Int(sender.Text)
            UpdateTouchedValues(True)
        End If
    End Sub

    Private Sub Receive_Click(ByVal sender As Object, ByVal e As EventArgs) Handles but_Receive.Click
        ' When BusyBegin returns False the handler exits at once and BusyEnd is not called.
        If BusyBegin(sender.Name) = False Then Exit Sub

        Dim myDisplayUnit As Object
        ' The display unit is read before the receive, so the Weight test below uses the unit that
        ' was selected when the button was clicked.
        myDisplayUnit = cbx_DisplayUnit.SelectedIndex

        If ReceiveAndRenderAllSetupData(True, True, True, 0) Then

            ' The saved platform index is reused only if the received setup has that many
            ' platforms. For example, a saved index of 2 with PlatformCount 2 falls back to index
            ' 0.
            If m_Preferences.PlatformSelectedIndex < m_SetupDataReceived.PlatformCount Then

                ' The combo is enabled for the assignment and the PlatformSelect call, and its
                ' earlier Enabled state is restored afterwards.
                Dim _PlatformSelectEnable As Object = cbx_PlatformSelect.Enabled
                cbx_PlatformSelect.Enabled = True
                cbx_PlatformSelect.SelectedIndex = m_Preferences.PlatformSelectedIndex

                If PlatformSelect(cbx_PlatformSelect.SelectedIndex, True) = False Then MsgBox("Error")
                cbx_PlatformSelect.Enabled = _PlatformSelectEnable

                ' In Weight display, the calibrated info of the selected platform in
                ' m_SetupDataReceivedFirst is marked invalid.
                If myDisplayUnit = CaToolForm.DisplayUnits.Weight Then
                    m_SetupDataReceivedFirst.IsCalibratedInfoValid(cbx_PlatformSelect.SelectedIndex) = False
                End If

            Else
                cbx_PlatformSelect.SelectedIndex = 0
            End If
        End If

        BusyEnd()
    End Sub

    Private Sub MsgRestore_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr_MsgRestore.Tick
        MessageRestore()
        ' The timer restores the message once and then turns itself off.
        tmr_MsgRestore.Enabled = False
    End Sub

    ''' <summary>
    ''' Copies the items and selection of cbx_Filter into DestCombo. The destination is disabled
    ''' while its index is set, so an Enabled-guarded handler such as
    ''' FilterEquCal_SelectedIndexChanged does not transmit during the copy.
    ''' </summary>
    Private Sub FilterCopyCombo(ByVal DestCombo As ComboBox)
        DestCombo.Items.Clear()
        For Each _filterValue As String In cbx_Filter.Items
            DestCombo.Items.Add(_filterValue)
        Next
        DestCombo.Enabled = False
        DestCombo.SelectedIndex = cbx_Filter.SelectedIndex
        DestCombo.Enabled = True
    End Sub

    Private Sub FilterEquCal_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbx_FilterEqu.SelectedIndexChanged, cbx_FilterCal.SelectedIndexChanged
        If CBool(sender.enabled) = True Then
            ' Setting cbx_Filter raises Filter_SelectedIndexChanged, which stores the filter
            ' values and sets both mirrors back to this same index. The mirror handlers therefore
            ' do not fire again, because the index does not change.
            cbx_Filter.SelectedIndex = sender.SelectedIndex
            Dim Selected As Integer = cbx_Filter.SelectedIndex
            ' The filter index picks the rate and the window, average and pit sizes from
            ' m_FilterMgr, and these are sent as RATE and then TRIM.
            VerifyTxOk(Connection.TxAndWaitOk("RATE", m_FilterMgr.Rate(Selected)))
            VerifyTxOk(Connection.TxAndWaitOk("TRIM", m_FilterMgr.WinSize(Selected), m_FilterMgr.AvgSize(Selected), m_FilterMgr.PitSize(Selected)))
            ResetStabilityAllChannels()
        End If
    End Sub

    Private Sub Filter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbx_Filter.SelectedIndexChanged
        If cbx_Filter.Enabled Then
            Dim Selected As Integer = cbx_Filter.SelectedIndex
            m_SetupDataEdited.FilterRate(PlatformSelectedIdx) = m_FilterMgr.Rate(Selected)
            m_SetupDataEdited.FilterWindowSize(PlatformSelectedIdx) = m_FilterMgr.WinSize(Selected)
            m_SetupDataEdited.FilterAverageSize(PlatformSelectedIdx) = m_FilterMgr.AvgSize(Selected)
            m_SetupDataEdited.FilterPitSize(PlatformSelectedIdx) = m_FilterMgr.PitSize(Selected)
            UpdateTouchedValues(True)
        End If
        ' These lines run even while cbx_Filter is disabled, so the mirrors always follow it. If a
        ' mirror is enabled and its index really changes, its handler sends RATE and TRIM.
        cbx_FilterEqu.SelectedIndex = cbx_Filter.SelectedIndex
        cbx_FilterCal.SelectedIndex = cbx_Filter.SelectedIndex
    End Sub

    Private Sub Scan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles but_Scan.Click
        ' The port is closed before the scan dialog is given the port name, baud rate and number
        ' of addresses.
        Me.Connection.Close(True)
        Dim ScanFrm As New ScanForm(Me.ComboSerialPorts.Text, CInt(Me.ComboBaudRate.Text), cbx_InstrumentAddress.Items.Count, m_Config, New GetTranslatedTextDelegate(AddressOf GetTranslatedText))
        TranslateAllControls(ScanFrm)
        If ScanFrm.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Const IsValid As Boolean = True
            Dim IA As String = ScanFrm.InstrumentAddressFormatted

            ' The scanned address is accepted only if it is already in the address list. Checking
            ' ckb_Connect then starts the connection with it.
            If cbx_InstrumentAddress.Items.Contains(IA) = IsValid Then
                cbx_InstrumentAddress.Text = IA
                ckb_Connect.Checked = True
            Else
                ErrorManager.ReportMessage("Scan_Click() detected an 'Invalid Instrument Address' returned by ScanForm.ShowDialog()")
            End If
        End If
    End Sub


    Private Sub ComboBaudRate_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBaudRate.SelectedIndexChanged
        Dim Value As Object
        Value = CInt(ComboBaudRate.Text)
        ' Preferences are saved only when the baud rate actually differs from the stored one.
        If Value <> m_Preferences.BaudRate Then
            m_Preferences.BaudRate = CInt(Value)

            PreferencesSave()
        End If
    End Sub

#Region "Zone G Handlers"

    ''' <summary>
    ''' Accepts a gravity value between 9.75 and 9.85 inclusive. A comma is changed to a dot because
    ''' Val reads only a dot as the decimal separator. For example, "9,81" becomes 9.81 and is
    ''' valid. Val returns 0 for empty or non-numeric text, which is out of range.
    ''' </summary>
    Private Function G_IsValidString _
      (ByVal GravityString As String _
      ) As Boolean
        Dim Range As Boolean
        Try
            If GravityString.Contains(",") Then
                GravityString = GravityString.Replace(","c, "."c)
            End If

            Dim G_Value As Double
            G_Value = Val(GravityString)
            Const MinLimit As Double = 9.75
            Const MaxLimit As Double = 9.85
            Range = (MinLimit <= G_Value) And (G_Value <= MaxLimit)

        Catch _Exception As Exception
            Range = False
        End Try
        Return Range
    End Function

    ''' <summary>
    ''' Escape works in two steps. If the box already shows the edited value, the edited value is
    ''' reset to the received one. The box then shows the edited value, so a first Escape drops
    ''' unsaved typing and a second one returns to the received value.
    ''' </summary>
    Private Sub G_ZoneRestore( _
      ByVal theTextBox As TextBox _
      )
        If theTextBox.Name = "txb_CalZoneG" Then
            If txb_CalZoneG.Text = m_SetupDataEdited.CalZoneG(PlatformSelectedIdx) Then
                m_SetupDataEdited.CalZoneG(PlatformSelectedIdx) = m_SetupDataReceived.CalZoneG(PlatformSelectedIdx)
            End If
            txb_CalZoneG.Text = m_SetupDataEdited.CalZoneG(PlatformSelectedIdx)
        ElseIf theTextBox.Name = "txb_UseZoneG" Then

            If txb_UseZoneG.Text = m_SetupDataEdited.UseZoneG Then
                m_SetupDataEdited.UseZoneG = m_SetupDataReceived.UseZoneG
            End If
            txb_UseZoneG.Text = m_SetupDataEdited.UseZoneG
        End If
        UpdateTouchedValues(True)
    End Sub

    Protected Function ValidTextBoxG( _
      ByVal theTextBox As TextBox _
      ) As Boolean
        Dim Valid As Boolean = G_IsValidString(theTextBox.Text)
        If Not Valid Then
            ' The invalid-G warning blinks and is restored after 10000 ms, and the text stays
            ' selected for retyping.
            ShowMessageThenRestore("_WarnInvalidG", "", True, MSG_BLINK_NTIMES, 10000, True)
            theTextBox.SelectAll()
        End If
        Return Valid
    End Function


    Private Sub UseZoneG_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txb_UseZoneG.KeyPress, txb_CalZoneG.KeyPress
        ' ChrW(27) is the Escape key, and marking it handled stops further processing of the key.
        If e.KeyChar = ChrW(27) Then
            G_ZoneRestore(CType(sender, TextBox))
            e.Handled = True
        End If
    End Sub

    Private Sub ZoneG_Validating _
      ( _
        ByVal sender As System.Object, _
        ByVal e As System.ComponentModel.CancelEventArgs _
      ) Handles txb_UseZoneG.Validating, txb_CalZoneG.Validating
        If ValidTextBoxG(CType(sender, TextBox)) Then
            ' Both gravity fields are stored, whichever box raised the event, because both texts
            ' are read here.
            m_SetupDataEdited.UseZoneG = txb_UseZoneG.Text
            m_SetupDataEdited.CalZoneG(PlatformSelectedIdx) = txb_CalZoneG.Text
            UpdateTouchedValues(True)
        Else
            ' Cancelling keeps the focus in the box until the text is valid.
            e.Cancel = True
        End If
    End Sub

    Private Sub ZoneG_LostFocus _
      ( _
        ByVal sender As System.Object, _
        ByVal e As System.EventArgs _
      ) Handles txb_UseZoneG.LostFocus, txb_CalZoneG.LostFocus
        ' On focus loss, valid text is stored for the box that lost focus, and invalid text is
        ' reverted through G_ZoneRestore.
        If G_IsValidString(sender.Text) Then
            If sender.Name = "txb_UseZoneG" Then
                m_SetupDataEdited.UseZoneG = txb_UseZoneG.Text
            ElseIf sender.Name = "txb_CalZoneG" Then
                m_SetupDataEdited.CalZoneG(PlatformSelectedIdx) = txb_CalZoneG.Text
            End If

        Else
            G_ZoneRestore(CType(sender, TextBox))
        End If
        UpdateTouchedValues(True)
    End Sub

#End Region

    Private Sub OnConnectionInterrupted() Handles Connection.OnConnectionInterrupted
        AppSetState(MyState._ConnectionInterrupted)
    End Sub
    Private Sub OnConnectionRestored() Handles Connection.OnConnectionRestored
        AppSetState(MyState._ConnectionRestored)
    End Sub
    Private Sub OnConnectionAborted() Handles Connection.OnConnectionAborted
        ' After an abort the platform combo is disabled and reset to 0 before the state changes to
        ' NotConnected, and the form is re-enabled.
        cbx_PlatformSelect.Enabled = False
        cbx_PlatformSelect.SelectedIndex = 0
        AppSetState(MyState.NotConnected)
        ckb_Connect.Checked = False
        Me.Cursor = System.Windows.Forms.Cursors.Default
        EnableEverything(True)
    End Sub
    Private Sub OldPacketID_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ckb_OldPacketID.CheckedChanged
        m_OldPacketID = ckb_OldPacketID.Checked
    End Sub

    Private Sub Default_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles but_Default.Click
        Dim _DoIt As Boolean

        ' DefaultButton2 makes No the default answer for this destructive request.
        Const queryButtons As MsgBoxStyle = MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2
        _DoIt = MsgBox(GetTranslatedText("_DefaultOnInstrumentConfirm"), queryButtons) = MsgBoxResult.Yes

        If _DoIt Then
            ' The reply from TxAndWaitOk is not checked here, and the close request and disconnect
            ' follow in either case.
            Connection.TxAndWaitOk("DEFAULT")
            AppSetState(MyState.ConnectionCloseRequest)
            ckb_Connect.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Escape switches the box between the edited and received ADC values. Text equal to the edited
    ''' value is reverted, and the edited value takes the received value. Text equal to the received
    ''' value is set back to the edited value.
    ''' </summary>
    Private Sub CalPtConvVal_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txb_CalPtConvVal_8.KeyPress, txb_CalPtConvVal_7.KeyPress, txb_CalPtConvVal_6.KeyPress, txb_CalPtConvVal_5.KeyPress, txb_CalPtConvVal_4.KeyPress, txb_CalPtConvVal_3.KeyPress, txb_CalPtConvVal_2.KeyPress, txb_CalPtConvVal_1.KeyPress
        If e.KeyChar = ChrW(27) Then
            Dim index As Integer
            index = Util.GetIndexFromName(sender.Name)

            If m_txbCalPtConvVal(index).Text = m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, index).ToString Then
                m_txbCalPtConvVal(index).Text = m_SetupDataReceived.CalPointAdcValue(PlatformSelectedIdx, index).ToString
                m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, index) = m_SetupDataReceived.CalPointAdcValue(PlatformSelectedIdx, index)
            ElseIf m_txbCalPtConvVal(index).Text = m_SetupDataReceived.CalPointAdcValue(PlatformSelectedIdx, index).ToString Then
                m_txbCalPtConvVal(index).Text = m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, index).ToString
            End If
            ' The paired mV/V box is recalculated from whatever ADC text is now shown.
            m_txbCalPtMvVal(index).Text = Util.GetMvvFromAdcAsString(CInt(m_txbCalPtConvVal(index).Text))
            UpdateTouchedValues(True)
            e.Handled = True
        End If
    End Sub

    Private Sub CalPtConvVal_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txb_CalPtConvVal_8.Validating, txb_CalPtConvVal_7.Validating, txb_CalPtConvVal_6.Validating, txb_CalPtConvVal_5.Validating, txb_CalPtConvVal_4.Validating, txb_CalPtConvVal_3.Validating, txb_CalPtConvVal_2.Validating, txb_CalPtConvVal_1.Validating
        ' ADC counts must be digits only. Otherwise the message blinks for 5000 ms and the focus
        ' stays in the box.
        If Not Util.IsDigitsOnly(sender.Text) Then
            ShowMessageThenRestore("_ErrValue", "", True, MSG_BLINK_NTIMES, 5000, True)
            sender.SelectAll()
            e.Cancel = True
        End If
    End Sub

    Private Sub CalPtConvVal_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txb_CalPtConvVal_8.Validated, txb_CalPtConvVal_7.Validated, txb_CalPtConvVal_6.Validated, txb_CalPtConvVal_5.Validated, txb_CalPtConvVal_4.Validated, txb_CalPtConvVal_3.Validated, txb_CalPtConvVal_2.Validated, txb_CalPtConvVal_1.Validated
        Dim index As Integer
        index = Util.GetIndexFromName(sender.Name)
        ' The index taken from the control's name selects both the setup slot and the paired mV/V
        ' box. Nothing is stored when that box does not exist.
        If Not IsNothing(m_txbCalPtMvVal(index)) Then
            m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, index) = CInt(sender.Text)
            m_txbCalPtMvVal(index).Text = Util.GetMvvFromAdcAsString(CInt(sender.Text))
            UpdateTouchedValues(True)
        End If
    End Sub


    Private Sub CalPtMvVal_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txb_CalPtMvVal_8.Validating, txb_CalPtMvVal_7.Validating, txb_CalPtMvVal_6.Validating, txb_CalPtMvVal_5.Validating, txb_CalPtMvVal_4.Validating, txb_CalPtMvVal_3.Validating, txb_CalPtMvVal_2.Validating, txb_CalPtMvVal_1.Validating
        Try
            Dim value As Double
            ' CDbl follows the current culture, and any text it cannot convert cancels validation.
            value = CDbl(sender.Text)
        Catch _Exception As Exception
            ShowMessageThenRestore("_ErrValue", "", True, MSG_BLINK_NTIMES, 5000, True)
            sender.SelectAll()
            e.Cancel = True
        End Try
    End Sub
    Private Sub CalPtMvVal_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles txb_CalPtMvVal_8.Validated, txb_CalPtMvVal_7.Validated, txb_CalPtMvVal_6.Validated, txb_CalPtMvVal_5.Validated, txb_CalPtMvVal_4.Validated, txb_CalPtMvVal_3.Validated, txb_CalPtMvVal_2.Validated, txb_CalPtMvVal_1.Validated
        Dim index As Integer
        index = Util.GetIndexFromName(sender.Name)
        If Not IsNothing(m_txbCalPtConvVal(index)) Then
            ' The mV/V entry is converted to ADC counts, written to the paired box, and stored
            ' from that box's text. Setting Text from code does not raise that box's Validated
            ' handler.
            m_txbCalPtConvVal(index).Text = Util.GetAdcFromMvvAsString(CDbl(sender.Text))
            m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, index) = CInt(m_txbCalPtConvVal(index).Text)
            UpdateTouchedValues(True)
        End If
    End Sub




#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base class always disposes, even if disposing the
        ' components throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region

End Class
