Option Explicit On

Imports System.Math
Imports System.Threading

Partial Public Class CaToolForm
    Inherits System.Windows.Forms.Form

#Region " VAR "

#End Region

#Region "Consts"

#End Region

#Region "Params"

    ' channel containers
    ' comboboxes for the filters

#End Region

#Region "Props"
#Region "Connection"
#Region "SerialConnection"

#End Region
#End Region
    ' preferences

#End Region

#Region "Subs & Functions"

#Region "Calibration"

#Region "EquActions"

    Protected Sub EquStart_Click( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs) _
        Handles but_EquStart.Click

        ' Unsent edits are either transmitted before starting or the start is cancelled.
        If m_SetupDataEdited <> m_SetupDataReceived Then
            If MsgBox(GetTranslatedText("_SendChangesConfirm"), _
            vbYesNo Or vbQuestion) <> MsgBoxResult.Yes Then Exit Sub
            If BusyBegin(sender.Name) Then
                If Not TransmitAllData(m_SetupDataEdited, True, True) Then
                    ErrorManager.ReportMessage("TransmitAllData() returned False in EquStart_Click()")
                End If
                BusyEnd()
            End If
        End If

        ' EQUINIT is sent even when BusyBegin refused the transmit above.
        If Connection.TxAndWaitOk("EQUINIT") Then EquSetState(EquState.Started)
    End Sub

    Protected Sub EquZero_Click( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles but_EquZero.Click

        ' A channel shows load, so zeroing now would zero against that load.
        If m_EquLoadedChannel > 0 Then
            If MsgBox(GetTranslatedText("_WarnEquZeroConfirm"), vbYesNo Or vbQuestion) = MsgBoxResult.No Then Exit Sub
        End If

        If Not ConfirmIfUnstable(0) Then Exit Sub

        If BusyBegin(sender.Name) Then
            ' UP to 1.4 , the following needs to be performed only if the next command is OK
            If VerifyTxOk(Connection.TxAndWaitOk("EQUZERO")) Then
                Dim i As Integer
                ' 'TX OK' so we set 'Zero'
                For i = 1 To m_SetupDataEdited.ChannelCount(PlatformSelectedIdx)
                    m_Channels(i).SetZero()
                Next i
                EquSetState(EquState.ZeroDone)
            End If
            BusyEnd()
        End If
    End Sub

    Protected Sub EquCapture_Click( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles but_EquCapture.Click

        ' A capture needs a current channel; 0 means none.
        If m_EquCurrentChannel = 0 Then
            ErrorManager.ReportMessage("EquCapture_Click() rejected due to (m_EquCurrentChannel = 0)")
            Exit Sub
        End If

        ' Allow to Capture the same channel twice if needed.
        If EquIsChannelDone(m_EquCurrentChannel) Then
            If MsgBox(GetTranslatedText("_EquConfirmDoneAlready"), vbYesNo Or vbDefaultButton2) = MsgBoxResult.No Then Exit Sub
        End If

        If ConfirmIfUnstable(m_EquCurrentChannel) Then
            If BusyBegin(sender.Name) Then
                ' The instrument channel is zero-based; e.g. current channel 2 sends "EQULOAD,1".
                If VerifyTxOk(Connection.TxAndWaitOk("EQULOAD", CStr(m_EquCurrentChannel - 1))) Then
                    EquOnChannelDone(CByte(m_EquCurrentChannel))
                    ' EQUEND is sent only once every channel has been captured.
                    If EquIsAllChannelsDone() Then
                        m_EquArrow.Show(False, False)
                        If VerifyTxOk(Connection.TxAndWaitOk("EQUEND")) Then
                            EquBlankAdcPoints()
                            EquRetrieveAndRenderCoeff()
                            EquShowChannels(True, True)
                            ShowMessage("_EquDoneOk", "", False, -1)
                            EquSetState(EquState.Completed)
                        End If
                    Else
                        ' Allow to decide 'abort' 
                        but_EquAbort.Enabled = True
                    End If
                Else
                    ' corresponding channel text is marked as 'error', so ...
                    EquErrorMark(CByte(m_EquCurrentChannel - 1))
                End If
                BusyEnd()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True whenever the user confirms, even if EQUCANC fails; the state becomes Aborted
    ''' only when the instrument acknowledges.
    ''' </summary>
    Private Function EquAbortConfirmed() As Boolean
        If MsgBox(GetTranslatedText("_EquConfirmAbort"), vbYesNo Or vbQuestion) = MsgBoxResult.Yes Then
            If VerifyTxOk(Connection.TxAndWaitOk("EQUCANC")) Then
                EquSetState(EquState.Aborted)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub EquAbort_Click( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles but_EquAbort.Click
        If EquAbortConfirmed() Then
            ShowMessage("_EquCanceled", "", False, -1)
            EquRetrieveAndRenderCoeff()
        End If
    End Sub

#End Region

#End Region


#Region "SetState"

#Region "DisconnectRequest"

    Private Sub RejectToggleConnect()
        ' prevent re-entrance
        ckb_Connect.Enabled = False
        ' revert old value
        ckb_Connect.Checked = Not ckb_Connect.Checked
        ' allow to change again
        ckb_Connect.Enabled = True
    End Sub

    Private Function CanDisconnect() As Boolean
        If m_MyState = MyState.Connected Then
            ' collect info at leaving
            If m_SetupDataEdited <> m_SetupDataReceived Then
                Select Case MsgBox(GetTranslatedText("_SendBeforeDisconnecting"), _
                                            MsgBoxStyle.YesNoCancel Or Microsoft.VisualBasic.MsgBoxStyle.Question)
                    Case MsgBoxResult.Yes
                        If BusyBegin("CanDisconnect()") Then
                            If Not TransmitAllData(m_SetupDataEdited, True, True) Then
                                ErrorManager.ReportMessage("TransmitAllData() returned False in CanDisconnect()")
                            End If
                            BusyEnd()
                        End If
                    Case MsgBoxResult.No
                        ' reset ALL SetupDataEdited values
                        m_SetupDataReceived.CopyTo(m_SetupDataEdited)
                        RenderSetupDataEdited(PlatformSelectedIdx, True)
                    Case MsgBoxResult.Cancel
                        Return False
                End Select
            End If
            ' Received data that differs from the first received data has been sent but not saved;
            ' answering No disconnects without saving.
            If m_SetupDataReceived <> m_SetupDataReceivedFirst Then
                Select Case MsgBox(GetTranslatedText("_SaveBeforeDisconnecting"), _
                                            MsgBoxStyle.YesNoCancel Or Microsoft.VisualBasic.MsgBoxStyle.Question)
                    Case MsgBoxResult.Yes
                        If VerifyTxOk(Connection.TxAndWaitOk("SAVE")) Then
                            ShowMessage("_SavedOnInstrumentOk", "", False, -1)
                        End If
                    Case MsgBoxResult.Cancel
                        Return False
                End Select
            End If
            Return True
        Else
            Return True
        End If
    End Function

    Public Sub Disconnect()
        EnableEverything(True)
        ' The combo is disabled before its index is reset so that
        ' PlatformSelect_SelectedIndexChanged ignores the change.
        cbx_PlatformSelect.Enabled = False
        cbx_PlatformSelect.SelectedIndex = 0
        Connection.Close(True)
        AppSetState(MyState.NotConnected)
        ' in case a communication was reset during a programming operation
        Cursor = Cursors.Default
    End Sub

    Private Sub Connect_CheckedChanged( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles ckb_Connect.CheckedChanged

        ' Changes made by code while the box is disabled, such as in RejectToggleConnect, are
        ' ignored here.
        If ckb_Connect.Enabled Then
            If ckb_Connect.Checked Then
                ' The port is saved to preferences only when connecting, before the request
                ' starts.
                m_Preferences.SerialPortName = ComboSerialPorts.Text
                PreferencesSave()
                AppSetState(MyState._ConnectionRequest)
            Else
                ' For each state, a declined confirmation reverts the checkbox so that it keeps
                ' matching the connection.
                Select Case m_MyState
                    Case MyState.NotConnected
                        ' already disconnected
                    Case MyState.Calibrating
                        If Not CalAbortConfirmed() Then
                            RejectToggleConnect()
                            Exit Sub
                        End If
                        Disconnect()
                    Case MyState.Equalizing
                        If Not EquAbortConfirmed() Then
                            RejectToggleConnect()
                            Exit Sub
                        End If
                        Disconnect()
                    Case MyState._ActivateProtocolWRJE, MyState.TryingConnecting, _
                         MyState.ConnectionTryngRestoring, MyState.Connected
                        If Not CanDisconnect() Then
                            RejectToggleConnect()
                            Exit Sub
                        End If
                        Disconnect()
                    ' During a request or after termination nothing is open yet, so only the state
                    ' is reset.
                    Case MyState._ConnectionRequest, MyState._ConnectionTerminated
                        AppSetState(MyState.NotConnected)
                    Case MyState.ConnectionCloseRequest
                        Disconnect()
                    Case Else
                        RejectToggleConnect()
                End Select
            End If

            ' Port, baud rate and address can be edited only while the box is unchecked.
            ComboSerialPorts.Enabled = Not ckb_Connect.Checked
            ComboBaudRate.Enabled = ComboSerialPorts.Enabled
            cbx_InstrumentAddress.Enabled = ComboSerialPorts.Enabled
            If ckb_Connect.Checked Then
                ' The Tag holds a translation key, and the caption is looked up from it below.
                ckb_Connect.Tag = "_Disconnect"
            Else
                ckb_Connect.Tag = "_Connect"
                pbx_Legal.Visible = False
            End If
            ckb_Connect.Text = GetTranslatedText(CStr(ckb_Connect.Tag))
            but_Scan.Enabled = Not ckb_Connect.Checked
        End If
    End Sub

#End Region

#Region "PlatformSelection"

    Private Sub PlatformSelect_SelectedIndexChanged( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles cbx_PlatformSelect.SelectedIndexChanged

        ' Selection changes made by code while the combo is disabled are ignored, and so is
        ' reselecting the current platform.
        If cbx_PlatformSelect.Enabled Then
            If cbx_PlatformSelect.SelectedIndex <> PlatformSelectedIdx Then
                If PlatformSelect(cbx_PlatformSelect.SelectedIndex, True) Then
                    EquCheck()
                Else
                    MsgBox("PlatformSelect() failed!")
                End If
            End If
        End If
    End Sub

#End Region

#Region "Pages"


    Private Sub EquCheck()
        ' used to enable elements and to inform the user if a channel was disabled
        ' and is no longer available for EQ.
        ' So the limit is on ch number always >= 2

        but_EquStart.Enabled = m_SetupDataEdited.ChannelCount(PlatformSelectedIdx) >= 2
        If Not but_EquStart.Enabled Then
            ' only needed here since EquCHECK is reached with at least one feedback for the usr.
            ' so this message replaces the others ( to avoid flashing back...)
            ShowMessageThenRestore("_WarnEquDisabledOneChannel", "", True, -1, 3000, True)
        End If

    End Sub

    Private Sub Pages_SelectedIndexChanged( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles tbc_Pages.SelectedIndexChanged

        ' Setting SelectedIndex back raises this event again, but with the index equal to the
        ' stored one the nested call does nothing.
        If m_tbcPagesLocked Then
            ' deny change page if m_tbcPagesLocked=True.
            If tbc_Pages.SelectedIndex <> m_tbcPagesSelectedIndex Then
                tbc_Pages.SelectedIndex = m_tbcPagesSelectedIndex
                ShowMessageThenRestore("_NavigationLocked", "", True, -1, 3000, True)
            End If
        Else
            ' Remembers the last page allowed, to be restored while pages are locked.
            m_tbcPagesSelectedIndex = tbc_Pages.SelectedIndex

            If m_MyState = MyState.Connected Then
                ' check tb calibration...
                Select Case _
                tbc_Pages.TabPages(tbc_Pages.SelectedIndex).Tag
                    Case "_Calibration"
                        CalIsInProgress()
                    Case "_Equalization"
                        EquCheck()
                End Select
            End If
        End If
    End Sub

#End Region

#Region "Channels"


    Private Sub ChannelCount_SelectedIndexChanged( _
    ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles cbx_ChannelCount.SelectedIndexChanged

        If cbx_ChannelCount.Enabled Then
            Dim NewChannelCount As Integer
            ' Val reads a leading number from the text; text with no number gives 0.
            NewChannelCount = CInt(Val(cbx_ChannelCount.Text))
            m_SetupDataEdited.ChannelCount(m_Preferences.PlatformSelectedIndex) = NewChannelCount

            'Channel Modification (Filter Add/Modify/Remove)
            m_FilterMgr.SetChannelCount(NewChannelCount)
            RenderPlatformFilter(m_Preferences.PlatformSelectedIndex)

            UpdateTouchedValues(True)
        End If
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Passes the result through; on success the touched values are updated, on failure the error
    ''' is shown.
    ''' </summary>
    Public Function VerifyTxOk(ByVal IsOk As Boolean) As Boolean
        If IsOk Then
            UpdateTouchedValues(True)
            Return True
        Else
            ShowError()
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns 0 on any exception, e.g. when the platform index is out of range.
    ''' </summary>
    Protected Function GetNumOfChannels() As Integer
        Try
            Return m_SetupDataEdited.ChannelCount(PlatformSelectedIdx)
        Catch ex As Exception
            ErrorManager.ReportException(ex, "in CaToolForm.GetNumOfChannels()")
            Return 0
        End Try
    End Function

#End Region

#Region "ButtonAreas"

    ''' <summary>
    ''' Runs for each polled reply and returns the next request string; it returns Nothing when the
    ''' platform index is -1, when the reply has fewer than 4 fields, or when the current state sets
    ''' no request.
    ''' </summary>
    Public Function OnRxFilteredDelegate(ByVal RxStrings() As String) As String
        Dim NewRequest As String

        If PlatformSelectedIdx = -1 Then
            ShowMessage("INVALID _PlIdx!", "", False, -1)
            Return Nothing
        End If
        If RxStrings.Length < 4 Then
            ErrorManager.ReportMessage("OnRxFilteredDelegate() found RxStrings.Length < 4")
            Return Nothing
        End If

        UpdateWeightStatus(RxStrings(1))
        ' RxStrings(4) may be missing even if 'RxStrings.Length>2'.

        ' Update channel number if we received it.
        If RxStrings.Length > 4 Then

            Dim ChannelNo As Integer
            ChannelNo = CInt(RxStrings(4))

            ' The instrument numbers channels from 0, while m_Channels keeps slot 0 for the
            ' filtered total and channels in 1..N; e.g. a reply channel of 2 selects
            ' m_Channels(3).
            If ChannelNo <> (m_ChannelNoRx - 1) Then m_ChannelNoRx = ChannelNo + 1

        End If

        '0, 1. In general, we store data in 'Channel Adc and Mv' and calculate (then display ) 'Channel Weight' "on the fly".
        m_Channels(m_ChannelNoRx).AdcPoints = CInt(RxStrings(2))

        ' >= .3: in "Old" code.. not sure since version uses lack of this field, so we enforce default if not found
        If RxStrings.Length > 3 Then
            m_Channels(m_ChannelNoRx).Microvolts = CInt(RxStrings(3))
        Else
            m_Channels(m_ChannelNoRx).Microvolts = 0
        End If

        Select Case m_MyState
            Case MyState.Equalizing
                If m_EquState = EquState.Started OrElse m_EquState = EquState.ZeroDone OrElse m_EquState = EquState.Channels Then
                    ' EquCheck current channel (we let timer loop thru each channel)
                    m_EquLoadedChannel = EquFindLoadedChannelNo()
                    If m_ChannelNoRx <> 0 Then
                        ' The ADC labels are zero-based, so channel n is shown in label n - 1.
                        m_EquLblAdcPoints(m_ChannelNoRx - 1).Text = CStr(m_Channels(m_ChannelNoRx).AdcPoints)
                    End If
                    ' Moves on to the next channel so that each poll in turn reads a different
                    ' channel.
                    m_ChannelNoRx += 1

                    Dim NumChannels As Integer
                    Dim i As Integer
                    Dim j As Integer
                    Dim k As Integer
                    NumChannels = m_SetupDataEdited.ChannelCount(PlatformSelectedIdx)
                    For i = 1 To NumChannels
                        j += m_Channels(i).AdcPoints
                        k += m_Channels(i).Microvolts
                    Next
                    ' Channel 0 is smoothed by halving the old value plus the sum of all channels,
                    ' using integer division; e.g. old 100 and sum 301 give (100 + 301) \ 2 = 200.
                    m_Channels(0).AdcPoints = (m_Channels(0).AdcPoints + j) \ 2
                    m_Channels(0).Microvolts = (m_Channels(0).Microvolts + k) \ 2

                    ' Wraps back to channel 1 after the last one; e.g. with 3 channels, 4 becomes
                    ' 1 and the next request is "CHFILTERED?,0".
                    If m_ChannelNoRx > NumChannels Then m_ChannelNoRx = 1
                    NewRequest = "CHFILTERED?," & CStr(m_ChannelNoRx - 1)
                End If
            Case MyState.Calibrating
                ' test if user is viewing 'filtered total' info and ask him to switch to a channel id
                If cbx_DisplayChannel.SelectedIndex <> 0 Then
                    ' switch between channel and Filtered
                    If m_ChannelNoRx = 0 Then
                        ' first solicit the channel
                        m_ChannelNoRx = cbx_DisplayChannel.SelectedIndex
                        NewRequest = "CHFILTERED?," & CStr(m_ChannelNoRx - 1)
                    Else
                        ' then solicit the filtered
                        m_ChannelNoRx = 0
                        NewRequest = "FILTERED?"
                    End If
                End If
                ' When m_CalLockUpdateAdcPoints is set, the values of the current calibration
                ' point stay frozen.
                If m_CalLockUpdateAdcPoints = False Then
                    'Cal.. AdcPoints are always presented as filtered
                    m_txbCalPtConvVal(m_CalCurrentPoint).Text = CStr(m_Channels(0).AdcPoints)
                    m_txbCalPtMvVal(m_CalCurrentPoint).Text = Util.GetMvvFromAdcAsString(m_Channels(0).AdcPoints)
                End If

        End Select

        ' after ':Calc' process made, update display
        Select Case m_DisplayUnits(PlatformSelectedIdx)
            Case DisplayUnits.AdcPoints
                DisplayWeight(CStr(m_Channels(m_ChannelNoDisplayed).AdcPoints), _
                               m_Channels(m_ChannelNoDisplayed).IsStable)
            Case DisplayUnits.mV
                DisplayWeight(m_Channels(m_ChannelNoDisplayed).MillivoltsFormatted, _
                                m_Channels(m_ChannelNoDisplayed).IsStable)
            Case DisplayUnits.Weight
                ' Weight is shown only from a filtered-total reply; any other reply resets
                ' m_ChannelNoRx to 0 instead of displaying.
                If m_ChannelNoRx = 0 Then
                    DisplayWeight(CStr(FormatWithDecimals(CStr(m_Channels(m_ChannelNoDisplayed).AdcPoints))), _
                                   CBool(m_WeightStatus And (m_Channels(m_ChannelNoDisplayed).IsStable)))
                Else
                    ' ConfirmIfUnstable().. the 1st message is lost!
                    m_ChannelNoRx = 0
                End If
        End Select

        Return NewRequest
    End Function

    Public Sub OnError(ByVal ErrorCode As String)
        ShowMessage("_Error Code " & ErrorCode, "", False, -1)
    End Sub

#End Region

#Region "SubSetup"

#Region "Init"

    Private Sub LedSwitchAllOff()
        pcb_LedCalibrated.Image = My.Resources.LedOff
        pcb_LedMotion.Image = My.Resources.LedOff
        pcb_LedZero.Image = My.Resources.LedOff
        pcb_LedOverload.Image = My.Resources.LedOff
        pcb_LedError.Image = My.Resources.LedOff
    End Sub

#End Region

#End Region

#Region "SubCalibration"

#End Region

#Region "SubEqu"

#End Region


#Region "ActivateXXX"

#Region "ActivateXXX"

    Private Sub ActivePlatformEnable(ByVal Enable As Boolean)
        If Not Enable Then LedSwitchAllOff()
        gbx_ActivePlatform.Enabled = Enable
    End Sub

    Private Sub OnEquOrCalStart()
        ' temporary fix.
        ' change DisplayUnit to a supported value.
        ' mV is not supported in Cal yet when the instrument is 'non calibrated'
        If cbx_DisplayUnit.SelectedIndex = 2 Then
            If m_SetupDataEdited.PlatformType(Me.PlatformSelectedIdx) = SetupData.TypeOfPlatform.Isolated Then
                cbx_DisplayUnit.SelectedIndex = 1
            Else
                cbx_DisplayUnit.SelectedIndex = 0
            End If
        End If

        cbx_PlatformSelect.Enabled = False

        ' Deny change page if m_tbcPagesLocked=True.
        m_tbcPagesLocked = True
        ' if needed, reset stability of each channels (needed for the last gross tests)
        ResetStabilityAllChannels()

        ' point to the 1st channel of LIST 1 (with filtered weight display)
        If cbx_DisplayChannel.SelectedIndex <> 0 Then cbx_DisplayChannel.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' The display unit forced in OnEquOrCalStart is not restored here.
    ''' </summary>
    Private Sub OnEquOrCalEnd()
        cbx_PlatformSelect.Enabled = True
        cbx_DisplayChannel.Enabled = True
        ' Allow change page if m_tbcPagesLocked=False.
        m_tbcPagesLocked = False
    End Sub


    Protected Sub EnableEditableControls(ByVal Enable As Boolean)
        gbx_Instrument.Enabled = Enable
        gbx_Platform.Enabled = Enable
        gbx_Settings.Enabled = Enable
        gbx_Ranges.Enabled = Enable
        gbx_Calibration.Enabled = Enable
    End Sub

    Protected Sub EnableEverything(ByVal Enable As Boolean)
        tbc_Pages.Enabled = Enable
        gbx_ActivePlatform.Enabled = Enable
    End Sub

#End Region

#End Region

#Region "SetState"

    Protected Sub AppSetState(ByVal NewState As MyState)
        Select Case NewState
            Case MyState.NotConnected
                SetLedOff()
                '  no data to show
                DisplayBlank()
                ''  leds off and display disabled
                ActivePlatformEnable(False)
                ''  disable  menu that will require to be connected
                but_ImportXml.Enabled = False
                but_Receive.Enabled = False
                but_Transmit.Enabled = False
                'PROTO 5
                but_SaveOnInstrument.Enabled = False
                but_Default.Enabled = False
                ''  disable 'Gross and Fine Cal'
                but_EquStart.Enabled = False
                but_CalStart.Enabled = False
                'PROTO 5
                but_CalNewZero.Enabled = False
                ''  disable edit
                EnableEditableControls(m_SetupDataEdited.IsFilled)
                ShowMessage("_MsgConnectToStart", "", False, -1)

            Case MyState._ActivateProtocolWRJE
                SetLedOrange()
                ' Sets the protocol-activation counter to 6.
                m_CntProtocolActivation = 6

            Case MyState._ConnectionEstablished
                SetLedGreen()
                ' stop autoconnecting
                Connection.PeriodicRequestStop()
                ''  protected sub enables       
                but_ImportXml.Enabled = True
                'menu Retrieve,Save and Show-Info enable
                but_Receive.Enabled = True
                but_Transmit.Enabled = True
                '' PROTO5
                but_SaveOnInstrument.Enabled = True
                but_Default.Enabled = True
                EnableEditableControls(True)

                ''  'Leds off and display enabled
                ActivePlatformEnable(True)
                ''  'setup enabled
                gbx_Instrument.Enabled = True
                gbx_Platform.Enabled = True
                cbx_PlatformSelect.Enabled = True
                ''  'by default  gross calibration disable frame come on False
                but_EquStart.Enabled = True
                ''  'by default  weight calibration disable frame come on False
                but_CalStart.Enabled = True
                ' proto 5 : Show these 2 now.
                but_SaveOnInstrument.Visible = True
                but_Default.Visible = True

            Case MyState._ConnectionInterrupted
                SetLedRed()
                ' the filters bound to serial port have to be removed
                m_FilterMgr.FilterCustomRemove(m_cbxFilters)
                ' restore status to 'nonCal Nor Equ nor NO_NO_POINT
                Select Case m_MyState
                    Case MyState.Calibrating
                        CalSetState(CalState.Aborted)
                    Case MyState.Equalizing
                        EquSetState(EquState.Aborted)
                    Case Else
                        ''  all disabled
                        ActivePlatformEnable(False)
                        cbx_PlatformSelect.Enabled = False
                End Select

            Case MyState._ConnectionRestored
                SetLedGreen()

            Case MyState.Calibrating
                OnEquOrCalStart()
                ''  'calibration frame is enabled
                ''  menu disable
                ''  'by default  weight calibration disable frame come on True
                ''  'enable default grid box
                'PROTO 5: While calibrating, no SaveOnInstrument is possible.
                but_CalNewZero.Visible = False
                but_EquStart.Enabled = False
                cbx_FilterCal.Enabled = True

            Case MyState.Equalizing
                OnEquOrCalStart()
                ''  'calibration frame is enabled
                ''  menu disable
                ''  'by default  gross calibration disable frame come on True
                ''  'enable default grid box
                but_CalStart.Enabled = False
                cbx_FilterEqu.Enabled = True

            Case MyState._EqualizingEnd
                OnEquOrCalEnd()
                but_CalStart.Enabled = True
                cbx_FilterEqu.Enabled = False
                ' The end states are transitional: what gets stored is Connected, never
                ' _EqualizingEnd.
                NewState = MyState.Connected
                ' Polling restarts on FILTERED? with m_ChannelNoRx at 0, so the next reply is read
                ' as the filtered total.
                Connection.PeriodicRequestStop()
                cbx_DisplayChannel.SelectedIndex = 0
                m_ChannelNoRx = 0
                ' RX_TIMEOUT_MS is the timeout passed here for each periodic request.
                Connection.PeriodicRequestStart("FILTERED?", New RxDataDelegate(AddressOf OnRxFilteredDelegate), Nothing, RX_TIMEOUT_MS, False)

            Case MyState._CalibratingEnd
                OnEquOrCalEnd()
                ''  'calibration frame is disabled
                ''  menu Transmit and Gross-Cal Enable
                but_EquStart.Enabled = True
                cbx_FilterCal.Enabled = False
                'PROTO 5: While calibrating, no SaveOnInstrument is possible.
                but_CalNewZero.Visible = True
                NewState = MyState.Connected

        End Select
        ' The assignment comes last so that the cases above can still read the old state.
        m_MyState = NewState

    End Sub
#End Region

End Class
