' Runs the calibration tool's connection to the instrument and loads its setup into the form. A
' repeating timer drives a state machine through serial open, protocol activation, hardware and
' version queries, a full setup download and the polling that follows, and it refreshes the
' equalization and calibration controls while connected. The receive functions fill
' m_SetupDataReceived command by command. Only after the instrument part and every platform
' succeed is that copied into m_SetupDataEdited and rendered. The remaining methods keep the
' platform, channel and display-channel combos in step with that edited data and restart the
' instrument polling when the displayed channel changes.
Option Explicit On

Partial Public Class CaToolForm
    Inherits System.Windows.Forms.Form

    ' Used to know if the data coming from RX have HIRES resolution

    Private Const RX_TIMEOUT_MS As Integer = 250

    ''' <summary>
    ''' Each tick performs at most one state step. States beginning with an underscore are transient
    ''' and move on through AppSetState. The connected states only refresh button colors, arrows and
    ''' stability indicators from data received by the periodic request.
    ''' </summary>
    Private Sub TimerTick_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr_Tick.Tick
        ' Holds the "ready to capture" result for whichever mode is active. ShowWeightStability
        ' and the button and arrow colors use it.
        Dim ThisIsEqualizationReady As Boolean

        ' A tick that arrives while the timer is disabled is reported and otherwise ignored.
        If tmr_Tick.Enabled Then
            ' Statics keep their values across ticks. InProgress makes a tick that arrives while
            ' an earlier one is still running do nothing.
            Static InProgress As Boolean = False
            ' Captured on the first tick only. It is written back to the timer once the setup has
            ' loaded, so any interval change made while connecting ends there.
            Static NormalTimerInterval As Integer = tmr_Tick.Interval

            If InProgress = False Then
                If Not Connection Is Nothing Then
                    ' Cleared in the Finally at the end of this block, so an exception cannot leave it set.
                    InProgress = True
                    Try

                        ' Termination reported by the connection takes priority and is handled by
                        ' the Select below within the same tick.
                        If Connection.IsTerminated Then
                            AppSetState(MyState._ConnectionTerminated)
                        End If

                        Select Case m_MyState
                            Case MyState._ConnectionRequest
                                ' If the port fails to open, unticking the connect checkbox hands
                                ' control back to the user. The state stays at _ConnectionRequest.
                                If Connection.Open(ComboSerialPorts.Text, CInt(ComboBaudRate.Text)) Then
                                    ShowMessage("_TryConnecting", "", False, MSG_BLINK_FOREVER)
                                    AppSetState(MyState._ActivateProtocolWRJE)
                                Else
                                    ckb_Connect.Checked = False
                                End If
                            Case MyState._ActivateProtocolWRJE
                                ' m_CntProtocolActivation counts down by one per tick. Each tick
                                ' sends WRJE plus a carriage return, and the instrument address is
                                ' sent first while the counter is above 3. Starting from 5, ticks
                                ' one and two send address and WRJE, ticks three to five send WRJE
                                ' only, and the sixth tick moves to _StartConnection.
                                If m_CntProtocolActivation > 0 Then
                                    If m_CntProtocolActivation > 3 Then
                                        Connection.TxRaw(cbx_InstrumentAddress.Text)
                                    End If
                                    Connection.TxRaw("WRJE" & vbCr)
                                    m_CntProtocolActivation -= 1
                                Else
                                    AppSetState(MyState._StartConnection)
                                End If
                            Case MyState._StartConnection
                                ' TryingConnecting is set before the blocking queries below. Any
                                ' failure sends the machine back to protocol activation.
                                AppSetState(MyState.TryingConnecting)

                                If ReceiveHwInfo() = False Then
                                    AppSetState(MyState._ActivateProtocolWRJE)
                                Else
                                    If m_IsHires Then
                                        VerifyTxOk(Connection.TxAndWaitOk("HIRES"))
                                    End If

                                    If Not VerifyTxOk(Connection.TxAndWaitOk("VERSION?")) Then
                                        AppSetState(MyState._ActivateProtocolWRJE)
                                    Else
                                        ' The VERSION? reply carries application, common library
                                        ' and setup versions as answer fields 1, 2 and 3.
                                        m_SetupDataReceived.ApplicationVersion = Connection.GetAnswer(1)
                                        m_SetupDataReceived.CommonLibVersion = Connection.GetAnswer(2)
                                        m_SetupDataReceived.SetupVersion = Connection.GetAnswer(3)

                                        AppSetState(MyState._ConnectionEstablished)
                                    End If
                                End If

                            Case MyState._ConnectionEstablished
                                If m_IsHires Then
                                    VerifyTxOk(Connection.TxAndWaitOk("HIRES"))
                                End If
                                ' HIRES is re-sent here, then TIMEOUT gives the instrument the
                                ' configured timeout in seconds before the long setup download.
                                VerifyTxOk(Connection.TxAndWaitOk("TIMEOUT", m_Config.Options.TimeoutSecWRJE.ToString))
                                BusyBegin("TimerTick_Tick()")

                                ' If the download fails, the state is left unchanged, so the next
                                ' tick repeats this whole step.
                                If ReceiveAndRenderAllSetupData() Then
                                    ' Keeps a snapshot of the setup as first received, separate
                                    ' from m_SetupDataReceived, which later downloads overwrite.
                                    m_SetupDataReceived.CopyTo(m_SetupDataReceivedFirst)

                                    ' The saved platform choice is used only if it is below the
                                    ' platform count just received. Otherwise the first platform
                                    ' is selected.
                                    If (m_Preferences.PlatformSelectedIndex < m_SetupDataReceived.PlatformCount) Then
                                        cbx_PlatformSelect.SelectedIndex = m_Preferences.PlatformSelectedIndex
                                    Else
                                        cbx_PlatformSelect.SelectedIndex = 0
                                    End If

                                    BusyEnd()

                                    tmr_Tick.Interval = NormalTimerInterval

                                    AppSetState(MyState.Connected)
                                    m_ChannelNoRx = 0

                                    Dim RxCmdFilteredRequest As String

                                    ' Polling starts with WEIGHT? or FILTERED? according to
                                    ' m_IsRequestingWeight, repeated with an RX_TIMEOUT_MS
                                    ' timeout, and replies go to OnRxFilteredDelegate.
                                    If m_IsRequestingWeight Then
                                        RxCmdFilteredRequest = "WEIGHT?"
                                    Else
                                        RxCmdFilteredRequest = "FILTERED?"
                                    End If
                                    Connection.PeriodicRequestStart(RxCmdFilteredRequest, AddressOf OnRxFilteredDelegate,
                                                                    Nothing, RX_TIMEOUT_MS, False)
                                Else
                                    BusyEnd()
                                    ErrorManager.ReportMessage("ReceiveAndRenderAllSetupData() returned False in TimerTick_Tick()")
                                End If

                            Case MyState.Connected, MyState.Equalizing, MyState.Calibrating
                                ' Update message in case of error coming from RX
                                If m_ErrorChannel Then
                                    txb_Display.ForeColor = Color.Red
                                    lbl_ChannelNo.Text = CStr(m_ErrorChannel)
                                    lbl_ChannelNo.Visible = True
                                    lbl_ErrorChannelNo.Visible = True
                                Else
                                    lbl_ChannelNo.Visible = False
                                    lbl_ErrorChannelNo.Visible = False
                                End If

                                ' During equalization, the Started sub-state waits for zero. It is
                                ' ready when channel 0 is stable and no channel is loaded.
                                If m_MyState = MyState.Equalizing Then
                                    If m_EquState = EquState.Started Then
                                        ThisIsEqualizationReady = (m_Channels(0).IsStable And (m_EquLoadedChannel = 0))
                                        ButtonSetColorCode(but_EquZero, ThisIsEqualizationReady)
                                    ElseIf m_EquLoadedChannel <= 0 Then
                                        m_EquArrow.Show(False, True)
                                        ButtonRestoreColorAndDisable(but_EquCapture)
                                    Else
                                        ' A loaded channel is ready when it is stable and not yet
                                        ' equalized. If EquArrowMoveToChannel returns True,
                                        ' readiness is forced off for this tick.
                                        ThisIsEqualizationReady = (m_Channels(m_EquLoadedChannel).IsStable And
                                                                   Not EquIsChannelDone(m_EquLoadedChannel))
                                        ButtonSetColorCode(but_EquCapture, ThisIsEqualizationReady)
                                        m_EquArrow.Show(True, True)
                                        If EquArrowMoveToChannel(m_EquLoadedChannel) Then
                                            ThisIsEqualizationReady = False
                                        End If
                                        m_EquArrow.ColorGreen(ThisIsEqualizationReady)

                                        ' When the loaded channel changes, the display combo
                                        ' follows it. Setting it programmatically does not trigger
                                        ' the manual-change message, because
                                        ' m_DisplayedChannelIsManualChange is only set by the
                                        ' dropdown.
                                        If m_EquLoadedChannel <> m_EquCurrentChannel Then
                                            m_EquCurrentChannel = m_EquLoadedChannel
                                            ' Set Display Channel box only if not already selected
                                            If m_EquCurrentChannel <> m_ChannelNoDisplayed Then
                                                cbx_DisplayChannel.SelectedIndex = m_EquCurrentChannel
                                            End If
                                        End If
                                    End If

                                    ShowWeightStability(ThisIsEqualizationReady)
                                End If

                                If m_MyState = MyState.Calibrating Then
                                    ' m_CalArrowMoved is consumed once, so CalOnArrowMoved runs a
                                    ' single time per arrow move.
                                    If m_CalArrowMoved Then
                                        m_CalArrowMoved = False
                                        CalOnArrowMoved()
                                    End If
                                    ' Calibration readiness starts from the stability of channel 0
                                    ' and may be lowered below for capture points.
                                    ThisIsEqualizationReady = m_Channels(0).IsStable

                                    If m_CalState = CalState.ZeroToDo Then
                                        ButtonSetColorCode(but_CalZero, ThisIsEqualizationReady)
                                    Else
                                        If m_CalCurrentPoint > 0 Then
                                            Dim ConvVal As Object
                                            Dim LastCapturedConvVal As Object

                                            ' A capture point is ready only if its converted value
                                            ' exceeds the previous point's by at least 1. For
                                            ' example, previous 1000 and current 1000 gives a
                                            ' difference of 0, which is not ready; 1001 is ready.
                                            ConvVal = Text2Int(m_txbCalPtConvVal(m_CalCurrentPoint).Text)

                                            If (ConvVal <> 0) Or (m_CalCurrentPoint > 0) Then
                                                LastCapturedConvVal = Text2Int(m_txbCalPtConvVal(m_CalCurrentPoint - 1).Text)

                                                If (ConvVal - LastCapturedConvVal) < 1 Then
                                                    ThisIsEqualizationReady = False
                                                End If
                                            End If
                                        End If

                                        ButtonSetColorCode(but_CalCapture, ThisIsEqualizationReady)
                                    End If
                                    m_CalArrow.ColorGreen(ThisIsEqualizationReady)

                                    ShowWeightStability(ThisIsEqualizationReady)
                                End If

                            Case MyState._ConnectionInterrupted
                                ' A lost link saves the current message and disables the UI. It
                                ' then moves to ConnectionTryngRestoring, which this Select does
                                ' not handle, so the ticks wait there.
                                Cursor = Cursors.WaitCursor
                                MessageSaveAndClear()
                                ShowMessage("_WarnConnectionLost", "", True, MSG_BLINK_FOREVER)
                                EnableEverything(False)
                                AppSetState(MyState.ConnectionTryngRestoring)

                            Case MyState._ConnectionRestored
                                ShowMessage("_ConnectionRestored", "", False, -1)
                                EnableEverything(True)
                                Cursor = Cursors.Default

                                ' After a restore, the hardware info is re-read and the
                                ' legal-for-trade display is refreshed from it. If the read fails,
                                ' the connection is terminated.
                                If ReceiveHwInfo() Then
                                    RenderLegalForTrade(m_SetupDataReceived)
                                    AppSetState(MyState.Connected)
                                Else
                                    AppSetState(MyState._ConnectionTerminated)
                                End If

                            Case MyState._ConnectionTerminated
                                EnableEverything(True)
                                Cursor = Cursors.Default
                                ' Unticking the connect checkbox returns the form to the state
                                ' where the user can start a new connection.
                                ckb_Connect.Checked = False
                                AppSetState(MyState.NotConnected)

                        End Select  ' Case m_MyState

                        ' Each time LegalForTrade mode is broken then Export XML button is disabled
                        but_ExportXml.Enabled = m_SetupDataEdited.IsFilled

                    Finally
                        ' Runs even when a state step throws, so later ticks are not blocked for
                        ' good.
                        InProgress = False
                    End Try
                End If
            End If  ' In progress
        Else
            ErrorManager.ReportMessage("tmr_Tick.Tick event fired when tmr_Tick.Enabled is False")
        End If
    End Sub

    Protected Sub DisplayBlank()
        ' Eight spaces blank the display text.
        txb_Display.Text = "        "
    End Sub

    Private Sub SendDigitalCellBrand()
        ' Sends the selected index of the digital cell brand combo as the DCBRAND value. The
        ' reply's success is not checked here.
        Connection.TxAndWaitOk("DCBRAND", CStr(cbx_DigitalCellBrand.SelectedIndex))
    End Sub

    ''' <summary>
    ''' Converts a 1-based channel number string to the 0-based index string the instrument expects,
    ''' for example "3" becomes "2". A non-numeric input shows the exception message and returns
    ''' Nothing.
    ''' </summary>
    Private Function ChNum2Idx(ByVal ChNum As String) As String
        Try
            Dim ChIdx As Integer = CInt(ChNum)
            ChIdx -= 1
            ChNum2Idx = ChIdx.ToString

        Catch exc As Exception
            ShowMessage(exc.Message, "", True, MSG_BLINK_NTIMES)
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Opening the dropdown marks the next selection change as coming from the user. Selections
    ''' made by code get no message.
    ''' </summary>
    Private Sub DisplayChannel_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbx_DisplayChannel.DropDown
        m_DisplayedChannelIsManualChange = True
    End Sub

    Private Sub DisplayChannel_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbx_DisplayChannel.SelectedIndexChanged
        ' The displayed channel is recorded before any early exit, so the equalization code can
        ' compare against it.
        m_ChannelNoDisplayed = cbx_DisplayChannel.SelectedIndex

        ' The flag is cleared after one use, so only the first selection after a dropdown shows
        ' the temporary message.
        If m_DisplayedChannelIsManualChange Then
            If (cbx_DisplayChannel.SelectedIndex = 0) Then  ' The string is "All"
                ShowMessageThenRestore(
                    "_DisplayingChannelAll", "", False, -1, 3000, True
                )
            Else
                ShowMessageThenRestore(
                    "_DisplayingChannel", cbx_DisplayChannel.Text, False, 3, 3000, True
                )
            End If

            m_DisplayedChannelIsManualChange = False
        End If

        ' Stops adding requests to Rx when equalizzation is started
        If Not (m_MyState = MyState.Equalizing And
                (m_EquState = EquState.ZeroDone Or m_EquState = EquState.Channels)
               ) Then
            ' Polling is restarted only when the combo is enabled and m_MyState is nonzero. It is
            ' skipped during equalization after zero is done, so the channel polling used there is
            ' left alone.
            If cbx_DisplayChannel.Enabled And CBool(m_MyState) Then
                ' The combo is handled in a different way for multichannel display and single channel
                If (cbx_DisplayChannel.SelectedIndex = 0) Then  ' The string is "All"
                    If m_DisplayedChannelIsManualChange Then
                        ShowMessage("_DisplayingChannelAll", String.Empty, False, -1)
                    End If

                    ' Item 0 means all channels. m_ChannelNoRx 0 and FILTERED? select the combined
                    ' reading.
                    m_ChannelNoRx = 0

                    Dim RxCmdVoid As String

                    RxCmdVoid = "FILTERED?"

                    ' Sends request FILTERED? to display the next weight
                    Connection.PeriodicRequestStart(RxCmdVoid, AddressOf OnRxFilteredDelegate,
                                                    Nothing, RX_TIMEOUT_MS, False)
                Else
                    ' While equalizing, a single-channel selection changes only what is displayed
                    ' and leaves the periodic request as it is.
                    If Not (m_MyState = MyState.Equalizing) Then ' Needed during loading of grd listbox
                        ' For combo item 2, m_ChannelNoRx becomes 2 and the request sent is
                        ' "CHFILTERED?,1".
                        m_ChannelNoRx = cbx_DisplayChannel.SelectedIndex

                        Dim RxCmdVoid As String

                        RxCmdVoid = "CHFILTERED?," & ChNum2Idx(CStr(m_ChannelNoRx))

                        ' Sends request CHFILTERED? to display the next weight
                        Connection.PeriodicRequestStart(RxCmdVoid, AddressOf OnRxFilteredDelegate,
                                                        Nothing, RX_TIMEOUT_MS, False)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub ChannelDisplaySelectAll()
        ' Assigning only when the index differs avoids firing SelectedIndexChanged, and restarting
        ' polling, when "All" is already shown.
        If (cbx_DisplayChannel.SelectedIndex <> 0) Then
            cbx_DisplayChannel.SelectedIndex = 0
        End If
    End Sub

    Private Sub PlatformCount_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbx_PlatformCount.SelectedIndexChanged
        ' Val reads the leading number of the item text, so item "3" gives 3.
        Dim PlatformCount As Integer = CInt(Val(cbx_PlatformCount.Text))

        If PlatformCount <> m_SetupDataEdited.PlatformCount Then
            ' If the selected platform would fall outside the new count, the selection moves to
            ' platform 0 before the count is stored.
            If cbx_PlatformSelect.SelectedIndex >= PlatformCount Then
                cbx_PlatformSelect.SelectedIndex = 0
            End If
            m_SetupDataEdited.PlatformCount = PlatformCount
            UpdateTouchedValues(True)
        End If
    End Sub

    Private Sub PlatformType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbx_PlatformType.SelectedIndexChanged
        ' A PlatformSelectedIdx of -1 means no platform is selected, and nothing is stored.
        If PlatformSelectedIdx <> -1 Then
            m_SetupDataEdited.PlatformType(PlatformSelectedIdx) = CType(cbx_PlatformType.SelectedIndex, SetupData.TypeOfPlatform)
            ' A type change rebuilds the channel-count choices, because analog and digital
            ' platforms allow different maximums.
            UpdateChannelCountCombo(PlatformSelectedIdx)
            UpdateTouchedValues(True)
        End If
    End Sub

    Protected Function ReceivePlatformCalPoints(ByRef SetupDataDest As SetupData, ByVal PlatformIdx As Integer) As Boolean
        ' Receives Calibration Points for selected Platform
        Dim PointIdx As Integer
        ' Point 0 is always stored. From point 1 on, the first point whose weight and ADC value
        ' are both 0 ends the list. For example, with points 0 to 2 set and point 3 returning 0,0,
        ' the loop stores 3 points and sets CalPointCount to 2.
        Dim SampleWeight As Integer
        Dim AdcValue As Integer

        ' The loop runs from 0 to CAL_MAX_POINTS inclusive. If no 0,0 pair appears, CalPointCount
        ' is not written here.
        For PointIdx = 0 To CAL_MAX_POINTS
            If Not VerifyTxOk(Connection.TxAndWaitOk("CALPOINT?", CStr(PointIdx))) Then Return False

            SampleWeight = CInt(Connection.GetAnswer(1))
            AdcValue = CInt(Connection.GetAnswer(2))

            If (PointIdx = 0) Or (SampleWeight <> 0) Or (AdcValue <> 0) Then  ' Save datum
                SetupDataDest.CalPointSampleWeight(PlatformIdx, PointIdx) = SampleWeight
                SetupDataDest.CalPointAdcValue(PlatformIdx, PointIdx) = AdcValue
            Else  ' Pass Number of calibration points; we can stop now
                SetupDataDest.CalPointCount(PlatformIdx) = PointIdx - 1
                Exit For
            End If
        Next

        ReceivePlatformCalPoints = True
    End Function

    Protected Function ReceiveAndRenderAllSetupData(
        Optional ByVal Verbose As Boolean = True,
        Optional ByVal HideCalCheckMarks As Boolean = True,
        Optional ByVal IncludeCalibrationPointsCurrentPlatform As Boolean = True,
        Optional ByVal PlatformToSelect As Integer = 0
    ) As Boolean
        Dim PlatformIdx As Integer

        ' Returns False on the first failed step. Because the copy to m_SetupDataEdited happens
        ' only after every query succeeds, a partial download never reaches the edited data or the
        ' form.
        ReceiveAndRenderAllSetupData = False

        If Verbose Then
            ShowMessage("_ReceivingData", "", False, -1)
        End If

        ' Receive and render board info
        If Not ReceiveSetupDataInstrument(m_SetupDataReceived) Then
            ErrorManager.ReportMessage("ReceiveSetupDataInstrument() returned False in ReceiveAndRenderAllSetupData()")
            Exit Function
        End If
        ' Receive platform dependant info
        For PlatformIdx = 0 To m_SetupDataReceived.PlatformUpperBound
            If Not ReceiveSetupDataPlatform(m_SetupDataReceived, PlatformIdx, IncludeCalibrationPointsCurrentPlatform) Then
                ErrorManager.ReportMessage("ReceiveSetupDataPlatform() returned False in ReceiveAndRenderAllSetupData()")
                Exit Function
            End If
        Next

        ' Everything the user edits starts from a fresh copy of what the instrument reported.
        ' Comparing the two is what drives the touched state.
        Me.m_SetupDataReceived.CopyTo(Me.m_SetupDataEdited)

        RenderSetupDataEdited(PlatformToSelect, HideCalCheckMarks)

        ' The platform-count combo is resized to the instrument's maximum and selects the current
        ' count.
        UpdatePlatformCountCombo(m_SetupDataEdited.PlatformNumMax, m_SetupDataEdited.PlatformCount)

        If Verbose Then
            ShowMessage("_ReceivingDataOk", "", False, -1)
        End If

        ReceiveAndRenderAllSetupData = True
    End Function

    Protected Function ReceiveSetupDataInstrument(ByRef SetupDataDest As SetupData) As Boolean
        ' Receives info that are not platform dependent
        ' Returns False if something went wrong
        If Not VerifyTxOk(Connection.TxAndWaitOk("MAXPLNUM?")) Then Return False
        ' Each query returns False at the first failure. Fields already written into SetupDataDest
        ' stay as received.
        SetupDataDest.PlatformNumMax = CInt(Connection.GetAnswer(1))

        If Not VerifyTxOk(Connection.TxAndWaitOk("PLNUM?")) Then Return False
        SetupDataDest.PlatformCount = CInt(Connection.GetAnswer(1))

        If Not VerifyTxOk(Connection.TxAndWaitOk("USEZONE?")) Then Return False
        SetupDataDest.UseZoneG = Connection.GetAnswer(1)

        If Not VerifyTxOk(Connection.TxAndWaitOk("DCBRAND?")) Then Return False
        SetupDataDest.DigitalCellBrandValueId = CInt(Connection.GetAnswer(1))

        Return True
    End Function

    Protected Function ReceiveSetupDataPlatform(
        ByRef SetupDataDest As SetupData,
        ByVal PlatformIdx As Integer,
        Optional ByVal IncludeCalibrationPointsCurrentPlatform As Boolean = True
    ) As Boolean
        ' Receives info that are platform dependent
        ' Returns False if something went wrong
        Dim Range As Integer
        ' Range, Div and the counters are filled from the replies to the platform-specific queries
        ' below.
        Dim Div As Integer
        Dim InstrumentReceiveIdx As Integer
        Dim ChannelCount As Integer
        Dim EquIdx As Integer
        Dim CntRangeExisting As Object

        Try
            ' PL selects the platform on the instrument. The queries that follow carry no platform
            ' argument, so they must come after it.
            If Not VerifyTxOk(Connection.TxAndWaitOk("PL", CStr(PlatformIdx))) Then Return False

            If Not VerifyTxOk(Connection.TxAndWaitOk("CALZONE?")) Then Return False
            SetupDataDest.CalZoneG(PlatformIdx) = Connection.GetAnswer(1)

            If Not VerifyTxOk(Connection.TxAndWaitOk("CHNUM?")) Then Return False
            ChannelCount = CInt(Connection.GetAnswer(1))
            ' A channel count outside 1 to CHANNEL_COUNT_MAX aborts the platform. It is not
            ' stored, and the count is shown to the user.
            If ((ChannelCount >= 1) And (ChannelCount <= W06RJE.CHANNEL_COUNT_MAX)) Then
                SetupDataDest.ChannelCount(PlatformIdx) = ChannelCount
            Else
                ErrorManager.ReportMessage(
                    String.Concat("ReceiveSetupDataPlatform() aborted due to ChannelCount = ", CStr(ChannelCount))
                )
                ShowMessage("Number of channels cannot be ", CStr(ChannelCount), True, MSG_BLINK_NTIMES)
                Return False
            End If

            If Not VerifyTxOk(Connection.TxAndWaitOk("CHTYPE?")) Then Return False
            SetupDataDest.PlatformType(PlatformIdx) = CInt(Connection.GetAnswer(1))

            If Not VerifyTxOk(Connection.TxAndWaitOk("UM?")) Then Return False
            SetupDataDest.WeightUnit(PlatformIdx) = CInt(Connection.GetAnswer(1))

            If Not VerifyTxOk(Connection.TxAndWaitOk("DECPOS?")) Then Return False
            SetupDataDest.DecimalCount(PlatformIdx, False) = CInt(Connection.GetAnswer(1))

            If Not VerifyTxOk(Connection.TxAndWaitOk("RATE?")) Then Return False
            SetupDataDest.FilterRate(PlatformIdx) = CInt(Connection.GetAnswer(1))

            If Not VerifyTxOk(Connection.TxAndWaitOk("TRIM?")) Then Return False
            SetupDataDest.FilterWindowSize(PlatformIdx) = CInt(Connection.GetAnswer(1))
            SetupDataDest.FilterAverageSize(PlatformIdx) = CInt(Connection.GetAnswer(2))
            SetupDataDest.FilterPitSize(PlatformIdx) = CInt(Connection.GetAnswer(3))

            If Not VerifyTxOk(Connection.TxAndWaitOk("GAIN?")) Then Return False
            SetupDataDest.Gain(PlatformIdx) = CInt(Connection.GetAnswer(1))

            CntRangeExisting = 0
            ' Ranges are numbered from 1 on the instrument and stored from index 0. The loop ends
            ' at a range or division of 0, or at error code "80". Any other failure aborts. For
            ' example, ranges 1 and 2 filled and range 3 returning 0 gives RangeCount 2.
            For InstrumentReceiveIdx = 1 To CAL_MAX_RANGES
                If Connection.TxAndWaitOk("RANGE?", InstrumentReceiveIdx.ToString) Then
                    Range = Text2Int(Connection.GetAnswer(1))
                    Div = Text2Int(Connection.GetAnswer(2))

                    If (Range = 0) Or (Div = 0) Then Exit For

                    SetupDataDest.Range(PlatformIdx, InstrumentReceiveIdx - 1) = Range
                    SetupDataDest.Div(PlatformIdx, InstrumentReceiveIdx - 1) = Div
                    CntRangeExisting += 1
                Else
                    If Connection.LastErrorCode = "80" Then Exit For
                    Return False
                End If
            Next
            SetupDataDest.RangeCount(PlatformIdx) = CntRangeExisting

            ' With fewer than two ranges, Multirange is set to "0" without asking. If the
            ' MULRANGE? query fails, Multirange is left unchanged and reception continues.
            If (CntRangeExisting < 2) Then
                SetupDataDest.Multirange(PlatformIdx) = "0"
            ElseIf VerifyTxOk(Connection.TxAndWaitOk("MULRANGE?")) Then
                SetupDataDest.Multirange(PlatformIdx) = Connection.GetAnswer(1)
            End If

            ' The request to RX can be heavy; it may be useful to receive only current platform cal points
            If (m_MyState = MyState._ConnectionEstablished) Or
               ((PlatformIdx = PlatformSelectedIdx) And IncludeCalibrationPointsCurrentPlatform) Then
                If Not ReceivePlatformCalPoints(SetupDataDest, PlatformIdx) Then Return False
            End If

            SetupDataDest.ClearCalibratedInfo(PlatformIdx)

            ' One equalization coefficient is read per channel, indices 0 to ChannelCount - 1,
            ' using the count validated above.
            For EquIdx = 0 To (ChannelCount - 1)
                If Not VerifyTxOk(Connection.TxAndWaitOk("EQUCOEFF?", CStr(EquIdx))) Then Return False
                SetupDataDest.EqualizCoeff(PlatformIdx, EquIdx) = Connection.GetAnswer(1)
            Next
        Catch exc As Exception
            ' Exceptions here, such as CInt on a non-numeric answer, are reported and turned into
            ' a False result.
            ErrorManager.ReportException(exc, " in ReceiveSetupDataPlatform()")
            Return False
        End Try

        Return True
    End Function

    Private Function ReceiveHwInfo() As Boolean
        ' The three answer fields of HWINFO? are stored as hardware id, serial number and status.
        ' On failure, none of the three fields is changed.
        If Not Connection.TxAndWaitOk("HWINFO?") Then Return False

        m_SetupDataReceived.HardwareId = Connection.GetAnswer(1)
        m_SetupDataReceived.SerialNumber = Connection.GetAnswer(2)
        m_SetupDataReceived.InstrumentStatus = Connection.GetAnswer(3)

        Return True
    End Function

    Private Sub UpdatePlatformCountCombo(ByVal PlatformMaxNum As Integer, ByVal PlatformCount As Integer)
        Dim i As Integer
        Dim CntItems As Integer

        CntItems = cbx_PlatformCount.Items.Count

        ' Item i-1 holds the text of i. For example, 2 items with a maximum of 4 adds "3" and "4",
        ' and a maximum of 1 removes item index 1.
        If CntItems < PlatformMaxNum Then
            For i = CntItems + 1 To PlatformMaxNum
                cbx_PlatformCount.Items.Add(
                    i.ToString
                )
            Next
        ElseIf CntItems > PlatformMaxNum Then
            For i = CntItems To PlatformMaxNum + 1 Step -1
                cbx_PlatformCount.Items.RemoveAt(i - 1)
            Next
        End If

        ' Platform count 3 selects index 2. A count of 0 gives index -1, which clears the
        ' selection.
        If cbx_PlatformCount.SelectedIndex <> (PlatformCount - 1) Then
            cbx_PlatformCount.SelectedIndex = PlatformCount - 1
        End If
    End Sub

    Private Sub UpdateDisplayChannelCombo(ByVal ChannelCount As Integer)
        Dim i As Integer
        Dim CntItems As Integer
        Dim LocCmb As LocalizedCombo

        ' Item 0 is "All", so CntItems is the number of channel items, and item i holds channel i.
        ' For example, items All,1,2,3,4 with ChannelCount 2 removes indices 4 and then 3.
        CntItems = cbx_DisplayChannel.Items.Count - 1
        LocCmb = GetLocalizedComboFromName("cbx_DisplayChannel")

        If CntItems < ChannelCount Then
            For i = CntItems + 1 To ChannelCount
                LocCmb.Add(
                    i.ToString
                )
            Next
        ElseIf CntItems > ChannelCount Then
            For i = CntItems To ChannelCount + 1 Step -1
                LocCmb.RemoveAt(i)
            Next
        End If

        ' Always falls back to "All", which triggers SelectedIndexChanged and restarts the
        ' combined polling.
        cbx_DisplayChannel.SelectedIndex = 0
    End Sub

    Private Sub UpdateChannelCountCombo(ByVal PlatformIdx As Integer)
        Dim i As Integer
        Dim CntItems As Integer
        Dim MaxChannelNum As Integer
        Dim PlatformType As SetupData.TypeOfPlatform

        CntItems = cbx_ChannelCount.Items.Count

        PlatformType = m_SetupDataEdited.PlatformType(PlatformIdx)
        ' Analog platforms allow 4 channels and digital ones allow CHANNEL_COUNT_MAX. Any other
        ' type leaves the combo untouched.
        Select Case PlatformType
            Case SetupData.TypeOfPlatform.Analog
                MaxChannelNum = 4
            Case SetupData.TypeOfPlatform.Digital
                MaxChannelNum = W06RJE.CHANNEL_COUNT_MAX
            Case Else
                Exit Sub
        End Select

        If MaxChannelNum > CntItems Then
            For i = CntItems + 1 To MaxChannelNum
                cbx_ChannelCount.Items.Add(
                    i.ToString
                )
            Next
            ' After growing the list, the stored channel count is selected, so count 3 selects
            ' index 2.
            cbx_ChannelCount.SelectedIndex = m_SetupDataEdited.ChannelCount(PlatformIdx) - 1
        ElseIf MaxChannelNum < CntItems Then
            ' When shrinking, the selection is set before the surplus items are removed. A stored
            ' count above the maximum is clamped and reported. For example, 8 items, an analog
            ' platform and a stored count of 6 select index 3, then items 8 down to 5 are removed.
            If m_SetupDataEdited.ChannelCount(PlatformIdx) > MaxChannelNum Then
                cbx_ChannelCount.SelectedIndex = MaxChannelNum - 1
                ErrorManager.ReportMessage(
                    String.Concat(
                        "UpdateChannelCountCombo() limited number of channels to ", CStr(MaxChannelNum),
                        " for PlatformIdx = ", CStr(PlatformIdx)
                    )
                )
            Else
                cbx_ChannelCount.SelectedIndex = m_SetupDataEdited.ChannelCount(PlatformIdx) - 1
            End If
        End If

        ' This loop runs only when the list holds more items than MaxChannelNum. It removes from
        ' the end so the remaining indices stay valid.
        For i = CntItems To MaxChannelNum + 1 Step -1
            cbx_ChannelCount.Items.RemoveAt(i - 1)
        Next
    End Sub

    Private Sub TouchItem(ByVal Item As Control, ByVal TouchIt As Boolean)
        ' Touched controls take the color named in the options, and others return to the system
        ' text color.
        If TouchIt Then
            Item.ForeColor = Color.FromName(m_Config.Options.TouchColorName)
        Else
            Item.ForeColor = SystemColors.ControlText
        End If
    End Sub
End Class
