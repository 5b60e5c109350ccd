' Runs the calibration and equalization screens of a form that exchanges text commands with a
' connected device. For calibration, CalStart_Click checks the ranges, sample loads and G zone,
' sends any pending edits and then sends CALINIT. Each capture click sends CALZERO or CALLOAD for
' m_CalCurrentPoint. OnCalPointOk then reads the ADC value back and either moves the arrow on, or
' at the last point sends the ranges and CALEND. Two setup copies are kept in step as commands
' succeed: m_SetupDataEdited holds the user's values and m_SetupDataReceived holds the device's
' values. For equalization, EquSetState changes the layout for each new state and starts a
' periodic filtered-channel request, and the helpers show or hide the channel labels, check marks
' and arrow.
Option Explicit On
Imports CalibrationTool.ErrorManager
Imports System.IO.Ports
Imports CalibrationTool.Gui
Imports CalibrationTool.PubSub
Imports CaTool.CaToolMessages

Partial Public Class CaToolForm
    Inherits System.Windows.Forms.Form

#Region " Calibration: Helper Functions "
    ' Note: More helper functions are located in Gui_BaseClass.vb
    '-------------------------------------------------------------------------------
    '  Name: CalIsSampleLoadSequenceOk
    '  Desc: Returns true if sample load sequence is correct
    '
    ' Inputs: 
    '
    ' Return: Boolean
    '
    '  Note: this should be called from within ValidateChildren(), so the
    '        latest edited data has already been updated into m_SetupDataEdited
    '-------------------------------------------------------------------------------
    Protected Function CalIsSampleLoadSequenceOk() As Boolean
        ' Walks points 1 to CalPointCount() and compares each weight with the one before it, so
        ' point 0 is only used as the base. Example: weights 0, 500, 400 fail at point 2 because
        ' 400 <= 500, so that box gets focus and the function returns False. Equal weights fail
        ' too.
        Dim AdcCalPtIdx As Byte
        Dim PrevCalPtValue As Integer
        For AdcCalPtIdx = 1 To CalPointCount()
            ' Boxes are skipped only when disabled, which OnCalPointOk does to each captured
            ' point. The previous weight is still read from the data even when the previous box is
            ' disabled.
            If m_txbCalPtSampleLoad(AdcCalPtIdx).Enabled Then
                PrevCalPtValue = m_SetupDataEdited.CalPointSampleWeight(PlatformSelectedIdx, AdcCalPtIdx - 1)
                Dim ThisCalPtValue As Integer = m_SetupDataEdited.CalPointSampleWeight(PlatformSelectedIdx, AdcCalPtIdx)
                If ThisCalPtValue <= PrevCalPtValue Then
                    ShowMessageThenRestore("_WarnSampleSeq", "", True, MSG_BLINK_NTIMES, 10000, True)
                    m_txbCalPtSampleLoad(AdcCalPtIdx).Focus()
                    m_txbCalPtSampleLoad(AdcCalPtIdx).SelectAll()
                    Return False
                End If
                ' A weight above the top range points the user at the range box at
                ' RangeUpperBound, not at the sample box, because the range limit is what has to
                ' change.
                If ThisCalPtValue > m_SetupDataEdited.RangeMaxValue(PlatformSelectedIdx) Then
                    ShowMessageThenRestore("_WarnRangeMax", "", True, MSG_BLINK_NTIMES, 10000, True)
                    m_txbRanges(m_SetupDataEdited.RangeUpperBound(PlatformSelectedIdx)).Focus()
                    m_txbRanges(m_SetupDataEdited.RangeUpperBound(PlatformSelectedIdx)).SelectAll()
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Undoes the per-point disabling that OnCalPointOk applies as points are captured.
    ''' </summary>
    Private Sub CalSampleTextBoxEnableAll()
        Dim txbHand As TextBox
        For Each txbHand In m_txbCalPtSampleLoad
            txbHand.Enabled = True
        Next
    End Sub

    ''' <summary>
    ''' Entries that are Nothing are skipped. The single error mark is hidden along with all the
    ''' check marks.
    ''' </summary>
    Private Sub CalCheckMarkHideAll()
        Dim lblHand As Label
        For Each lblHand In m_lblCheckCalPt
            If Not lblHand Is Nothing Then
                lblHand.Visible = False
            End If
        Next
        lbl_CalErrorMark.Visible = False
    End Sub

    ''' <summary>
    ''' Clears the converted ADC column and the mV column. Entries that are Nothing are skipped.
    ''' </summary>
    Private Sub CalEmptyAdcValueAll()
        Dim txbHand As TextBox
        For Each txbHand In m_txbCalPtConvVal
            If Not txbHand Is Nothing Then
                txbHand.Text = ""
            End If
        Next
        For Each txbHand In m_txbCalPtMvVal
            If Not txbHand Is Nothing Then
                txbHand.Text = ""
            End If
        Next
    End Sub
    ''' <summary>
    ''' The arrow is raised after the mark so the arrow stays drawn on top of it.
    ''' </summary>
    Private Sub CalCheckMarkPoint(ByVal NumPoint As Byte)
        m_lblCheckCalPt(NumPoint).Visible = True
        m_lblCheckCalPt(NumPoint).BringToFront()
        m_CalArrow.BringToFront()
    End Sub

    ''' <summary>
    ''' One error label is moved onto the check-mark position of the failing point instead of having
    ''' one error label per point.
    ''' </summary>
    Private Sub CalErrorMarkPoint(ByVal NumPoint As Byte)
        lbl_CalErrorMark.Location = m_lblCheckCalPt(NumPoint).Location
        lbl_CalErrorMark.Visible = True
        lbl_CalErrorMark.BringToFront()
    End Sub

    ''' <summary>
    ''' Reads the points from the device, then forces the received copy's point count to the edited
    ''' count before rendering, so the user's chosen count is kept. The received points are then
    ''' copied into the edited copy so both agree.
    ''' </summary>
    Private Sub CalReceiveAndRenderPoints()
        ReceivePlatformCalPoints(m_SetupDataReceived, PlatformSelectedIdx)
        m_SetupDataReceived.CalPointCount(PlatformSelectedIdx) = m_SetupDataEdited.CalPointCount(PlatformSelectedIdx)
        RenderPlatformCalPoints(m_SetupDataReceived, PlatformSelectedIdx)
        m_SetupDataReceived.CopyCalPointsTo(m_SetupDataEdited, PlatformSelectedIdx)
        UpdateTouchedValues(True)
    End Sub

    ''' <summary>
    ''' Takes the ADC value from answer field 2 of CALPOINT? and stores it in both copies and in the
    ''' textbox. For points above 0, the value must be strictly greater than the previous point's.
    ''' Example: zero ADC 1500 and point 1 ADC 1200 gives the warning and False, and neither the
    ''' arrow nor the index moves.
    ''' </summary>
    Private Function OnCalPointOk(ByVal NumPoint As Byte) As Boolean
        If VerifyTxOk(Connection.TxAndWaitOk("CALPOINT?", m_CalCurrentPoint.ToString())) Then
            m_SetupDataReceived.CalPointAdcValue(PlatformSelectedIdx, m_CalCurrentPoint) = Text2Int(Connection.GetAnswer(2))
            m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, m_CalCurrentPoint) = m_SetupDataReceived.CalPointAdcValue(PlatformSelectedIdx, m_CalCurrentPoint)
            m_txbCalPtConvVal(m_CalCurrentPoint).Text = m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, m_CalCurrentPoint).ToString()

            ' Zone 0 so no check one the adc value
            If (m_CalCurrentPoint > 0) Then
                ' The rule is strict, so an ADC value equal to the previous point's is rejected as
                ' well.
                If (m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, m_CalCurrentPoint) <= m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, m_CalCurrentPoint - 1)) Then
                    ShowMessageThenRestore("_CalLowAdcPts", "", True, MSG_BLINK_NTIMES, 6000, True)
                    Return False
                End If
            End If
        Else
            ReportMessage("Connection.TxAndWaitOk() failed in OnCalPointOk()")
            Return False
        End If
        ' The lock stays set until the arrow finishes a forward move (CalOnArrowMoved) or the user
        ' steps back (CalibBack_Click).
        m_CalLockUpdateAdcPoints = True
        ' Disabling the captured point's box stops its weight being edited and makes
        ' CalIsSampleLoadSequenceOk skip it.
        m_txbCalPtSampleLoad(NumPoint).Enabled = False
        ' Only the last point ends the run. The ranges are sent before CALEND, and CALEND is sent
        ' whatever TxRange returned.
        If (m_CalCurrentPoint = CalPointCount()) Then
            If Not TxRange(PlatformSelectedIdx) Then
                ReportMessage("TxRange() returned False in OnCalPointOk()")
                CalSetState(CalState.Init)
            End If
            Dim Ok As Boolean = VerifyTxOk(Connection.TxAndWaitOk("CALEND"))
            If Ok Then
                CalOnCompletedOk()
                CalCheckMarkPoint(CType(m_CalCurrentPoint, Byte))
                ' A differing calibration G zone makes the device switch to UseZoneG once
                ' calibration has ended.
                If m_SetupDataEdited.CalZoneG(PlatformSelectedIdx) <> m_SetupDataEdited.UseZoneG Then
                    If Not VerifyTxOk(Connection.TxAndWaitOk("USEZONE", m_SetupDataEdited.UseZoneG)) Then
                        ' Cal is finished and analyzer userg=0, but customer might want to change G manually
                    End If
                End If
            Else
                OnCalPointError(CType(m_CalCurrentPoint, Byte))
            End If
            ' Every setup value is reloaded after the last point, with the CALEND result passed
            ' through, and the first-received copy is marked as no longer holding valid calibrated
            ' info.
            ReceiveAndRenderAllSetupData(False, False, Ok, cbx_PlatformSelect.SelectedIndex)
            Dim IsCalibratedInfoValid As Boolean = False
            m_SetupDataReceivedFirst.IsCalibratedInfoValid(cbx_PlatformSelect.SelectedIndex) = IsCalibratedInfoValid
        Else
            ' For points before the last, the index is not incremented here. CalOnArrowMoved does
            ' that once the arrow animation reports a forward move.
            If (m_CalCurrentPoint = 0) Then
                CalSetState(CalState.ZeroDone)
            End If
            but_CalBack.Enabled = True
            but_CalAbort.Enabled = True
            CalArrowMove(m_CalCurrentPoint + 1)
        End If
        ' Returns False only when the readback fails or its ADC value does not rise. A failed
        ' CALEND still returns True after marking the error.
        Return True
    End Function

    ''' <summary>
    ''' Marks the point's row with the error label and moves calibration into the Failed state.
    ''' </summary>
    Private Sub OnCalPointError(ByVal NumPoint As Byte)
        CalErrorMarkPoint(NumPoint)
        CalSetState(CalState.Failed)
    End Sub

    ''' <summary>
    ''' Marks the last point as done, shows the success message and moves calibration into the
    ''' Completed state.
    ''' </summary>
    Private Sub CalOnCompletedOk()
        CalCheckMarkPoint(CType(m_CalCurrentPoint, Byte))
        ShowMessage("_CalibDoneOk", "", False, -1)
        CalSetState(CalState.Completed)
    End Sub

    ''' <summary>
    ''' Acts on the direction stored by CaOnArrowMovedDelegate. A forward move ticks the point,
    ''' advances m_CalCurrentPoint and unlocks ADC updates. A backward move re-enables the sample
    ''' box of the point that is now current so it can be edited again.
    ''' </summary>
    Private Sub CalOnArrowMoved()
        Me.Cursor = Cursors.Default
        If m_ArrowCalibMovedForward Then
            CalCheckMarkPoint(CType(m_CalCurrentPoint, Byte))
            m_CalCurrentPoint += 1
            m_CalLockUpdateAdcPoints = False
        Else
            m_txbCalPtSampleLoad(m_CalCurrentPoint).Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' Passed to m_CalArrow.MoveTo as the completion callback. It only records the fact and
    ''' direction of the move and ends the busy state, and leaves the point bookkeeping to
    ''' CalOnArrowMoved.
    ''' </summary>
    Public Sub CaOnArrowMovedDelegate(ByVal IsMovingForward As Boolean)
        m_CalArrowMoved = True
        m_ArrowCalibMovedForward = IsMovingForward
        BusyEnd()
    End Sub

    ''' <summary>
    ''' The arrow's target is the top edge of the destination point's sample-load textbox.
    ''' </summary>
    Private Sub CalArrowMove(ByVal DestPoint As Integer)
        m_CalArrow.MoveTo(m_txbCalPtSampleLoad(DestPoint).Top, AddressOf CaOnArrowMovedDelegate)
    End Sub

    '-------------------------------------------------------------------------------
    ' Name: CalConfirmIfDifferentG()
    ' Desc: Handle the case where User G is not 0: ask the user to confirm
    '
    ' Inputs: 
    '
    ' Return: Boolean
    '-------------------------------------------------------------------------------
    Private Function CalConfirmIfDifferentG() As Boolean
        ' No prompt when the calibration G zone already equals UseZoneG. Otherwise only a Yes lets
        ' calibration go on.
        If m_SetupDataEdited.CalZoneG(PlatformSelectedIdx) = m_SetupDataEdited.UseZoneG Then
            Return True
        Else
            Return MsgBox(GetTranslatedText("_CalDifferentG"), vbQuestion + vbYesNo) = vbYes
        End If
    End Function
#End Region

    '-------------------------------------------------------------------------------
    '  Name: CalStart_Click()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Private Sub CalStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_CalStart.Click
        ' Each check returns silently after showing its own warning or prompt. The order matters
        ' because the sample checks focus the offending box.
        If Not RangeIsSequenceOk() Then Return
        If Not CalIsSampleLoadSequenceOk() Then Return
        If Not CalConfirmIfDifferentG() Then Return
        ' A difference in user G alone does not ask to send changes. Answering No cancels the
        ' whole start.
        If (m_SetupDataEdited <> m_SetupDataReceived) AndAlso Not m_SetupDataEdited.IsSameExceptUserG(m_SetupDataReceived) Then
            If (MsgBox(GetTranslatedText("_SendChangesConfirm"), vbQuestion + vbYesNo) = MsgBoxResult.Yes) Then
                BusyBegin(sender.Name)
                m_SetupDataReceived.CalPointCount(PlatformSelectedIdx) = m_SetupDataEdited.CalPointCount(PlatformSelectedIdx)
                Dim i As Integer
                ' The bound is inclusive, so a count of 3 copies indexes 0 to 3, four entries
                ' counting the zero point.
                For i = 0 To CType(m_SetupDataEdited.CalPointCount(PlatformSelectedIdx), Integer)
                    m_SetupDataReceived.CalPointSampleWeight(PlatformSelectedIdx, i) = m_SetupDataEdited.CalPointSampleWeight(PlatformSelectedIdx, i)
                    m_SetupDataReceived.CalPointAdcValue(PlatformSelectedIdx, i) = m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, i)
                Next
                ' A failed transmit is only reported, and the start still goes on to CALINIT.
                If Not TransmitAllData(m_SetupDataEdited, True, False) Then
                    ReportMessage("TransmitAllData() returned False in CalStart_Click()")
                End If
                BusyEnd()
            Else
                Return
            End If
        End If
        ' The state moves to Started only when the device acknowledges CALINIT.
        PlatformSelect(cbx_PlatformSelect.SelectedIndex, True)
        If VerifyTxOk(Connection.TxAndWaitOk("CALINIT")) Then
            CalSetState(CalState.Started)
        Else
            ReportMessage("Connection.TxAndWaitOk(W06RJE.JobCode.CALINIT) failed in CalStart_Click()")
        End If
    End Sub

    '-------------------------------------------------------------------------------
    '  Name: CalibBack_Click()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Private Sub CalibBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_CalBack.Click
        ' Steps back one point: the current point's ADC and mV values are cleared, the index
        ' drops, and the check mark of the point now current is hidden so it can be captured
        ' again. The arrow callback then re-enables that point's sample box.
        If Not BusyBegin(sender.Name) Then Return
        m_txbCalPtConvVal(m_CalCurrentPoint).Text = ""
        m_txbCalPtMvVal(m_CalCurrentPoint).Text = ""
        m_CalCurrentPoint -= 1
        m_CalLockUpdateAdcPoints = False
        ' Returning to point 0 puts the state machine back in the ZeroToDo state.
        If (m_CalCurrentPoint = 0) Then
            CalSetState(CalState.ZeroToDo)
        End If
        m_lblCheckCalPt(m_CalCurrentPoint).Visible = False
        CalArrowMove(m_CalCurrentPoint)
        BusyEnd()
    End Sub

    '-------------------------------------------------------------------------------
    '  Name: TxRange()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Private Function TxRange(ByVal PlatformIdx As Integer) As Boolean
        ' Sends each range with its 1-based number, value and division. Example: RangeCount 2
        ' sends RANGE,1 with Range(0) and Div(0), then RANGE,2 with Range(1) and Div(1). Each
        ' acknowledged range is copied into the received copy at once, so a failure part way
        ' leaves the earlier ranges copied.
        Dim i As Integer
        For i = 1 To m_SetupDataEdited.RangeCount(PlatformIdx)
            If VerifyTxOk(Connection.TxAndWaitOk("RANGE", i.ToString(), CStr(m_SetupDataEdited.Range(PlatformIdx, i - 1)), CStr(m_SetupDataEdited.Div(PlatformIdx, i - 1)))) Then
                m_SetupDataReceived.Range(PlatformIdx, i - 1) = m_SetupDataEdited.Range(PlatformIdx, i - 1)
                m_SetupDataReceived.Div(PlatformIdx, i - 1) = m_SetupDataEdited.Div(PlatformIdx, i - 1)
            Else
                Return False
            End If
        Next
        ' MULRANGE follows the ranges, and RangeCount is copied into the received copy only after
        ' every command has succeeded.
        If VerifyTxOk(Connection.TxAndWaitOk("MULRANGE", CStr(m_SetupDataEdited.Multirange(PlatformIdx)))) Then
            m_SetupDataReceived.Multirange(PlatformIdx) = m_SetupDataEdited.Multirange(PlatformIdx)
        Else
            Return False
        End If
        m_SetupDataReceived.RangeCount(PlatformIdx) = m_SetupDataEdited.RangeCount(PlatformIdx)
        Return True
    End Function

    '-------------------------------------------------------------------------------
    '  Name: CalCapture_Click()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Private Sub CalCapture_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_CalCapture.Click, but_CalZero.Click
        ' Handles both the Zero and the Capture button: point 0 sends CALZERO, and any other point
        ' sends CALLOAD with the point number and its sample weight.
        If Not CalIsSampleLoadSequenceOk() Then
            Exit Sub
        End If
        If Not ConfirmIfUnstable(0) Then Return
        If Not BusyBegin(sender.Name) Then Return
        tmr_Tick.Enabled = True
        Dim Ok As Boolean
        If (m_CalCurrentPoint = 0) Then
            Ok = VerifyTxOk(Connection.TxAndWaitOk("CALZERO"))
        Else
            Ok = VerifyTxOk(Connection.TxAndWaitOk("CALLOAD", m_CalCurrentPoint.ToString(), CStr(m_SetupDataEdited.CalPointSampleWeight(PlatformSelectedIdx, m_CalCurrentPoint))))
        End If
        If Ok Then
            ' A rejected readback ends the busy state and leaves the arrow shown, so the same
            ' point can be captured again.
            If Not OnCalPointOk(CType(m_CalCurrentPoint, Byte)) Then
                BusyEnd()
                Exit Sub
            End If
        Else
            OnCalPointError(CType(m_CalCurrentPoint, Byte))
        End If
        ' m_CalCurrentPoint has not been incremented yet, so equality here means the last point
        ' was just handled, whether it succeeded or failed, and the arrow is hidden.
        If m_CalCurrentPoint = CalPointCount() Then
            m_CalArrow.Show(False, False)
        End If
        BusyEnd()
    End Sub

    '-------------------------------------------------------------------------------
    '  Name: CalAbortConfirmed()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return:  True if confirmed, False if cancelled
    '-------------------------------------------------------------------------------
    Private Function CalAbortConfirmed() As Boolean
        ' Returns True on Yes even if CALCANC is not acknowledged. Only the state change to
        ' Aborted depends on the device's answer.
        If (MsgBox(GetTranslatedText("_ConfirmCalibCancel"), vbQuestion + vbYesNo) = MsgBoxResult.Yes) Then
            If Connection.TxAndWaitOk("CALCANC") = True Then
                CalSetState(CalState.Aborted)
            End If
            Return True
        Else
            Return False
        End If
    End Function

    '-------------------------------------------------------------------------------
    '  Name: CalAbort_Click()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Private Sub CalAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_CalAbort.Click
        ' Copies the received ADC values for points 0 to the received count back into the edited
        ' copy, then redraws the platform and reports the cancel.
        If CalAbortConfirmed() Then
            Dim i As Integer
            For i = 0 To CType(m_SetupDataReceived.CalPointCount(PlatformSelectedIdx), Integer)
                m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, i) = m_SetupDataReceived.CalPointAdcValue(PlatformSelectedIdx, i)
            Next
            RenderSetupDataPlatform(m_SetupDataEdited, PlatformSelectedIdx, True)
            ShowMessage("_CalCanceled", "", False, -1)
        End If
    End Sub
    '-------------------------------------------------------------------------------
    '  Name: CalNewZero_Click()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Private Sub CalNewZero_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles but_CalNewZero.Click
        ' CALZEROMOD is sent only after the stability confirmation. On success the points are
        ' re-read and rendered, and the busy state always ends.
        If Not BusyBegin(sender.Name) Then Return
        If ConfirmIfUnstable(0) Then
            If VerifyTxOk(Connection.TxAndWaitOk("CALZEROMOD")) Then
                CalReceiveAndRenderPoints()
                ShowMessage("_CalNewZeroOk", "", False, -1)
            End If
        End If
        BusyEnd()
    End Sub

    ''' <summary>
    ''' Matches by control name. Returns -1 when the textbox is not in m_txbRanges.
    ''' </summary>
    Private Function RangeIdxFromTxbRange(ByVal TxbRange As TextBox) As Integer
        Dim Idx As Integer
        For Idx = 0 To m_txbRanges.GetUpperBound(0)
            If m_txbRanges(Idx).Name = TxbRange.Name Then
                Return Idx
            End If
        Next
        Return -1
    End Function
    Private Sub Range_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
        txb_Range1.Validated, _
        txb_Range2.Validated, _
        txb_Range3.Validated

        ' The typed value is stored as an integer scaled by Power10 of the decimal count. The box
        ' is then rewritten from the stored value, so what is shown is what was kept.
        Dim RangeIdx As Integer = RangeIdxFromTxbRange(CType(sender, TextBox))
        If RangeIdx <> -1 Then
            m_SetupDataEdited.Range(PlatformSelectedIdx, RangeIdx) = Text2Int(sender.text) * Power10(m_SetupDataEdited.DecimalCount(PlatformSelectedIdx, False))
            sender.Text = m_SetupDataEdited.RangeFormattedWithDecimals(PlatformSelectedIdx, RangeIdx)
            UpdateTouchedValues(True)
        End If
    End Sub

    ''' <summary>
    ''' Sample weights are stored on validation in SampleCalPt_Validated, not on each keystroke.
    ''' </summary>
    Private Sub SampleCalPt_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        txb_SampleCalPt1.TextChanged, _
        txb_SampleCalPt2.TextChanged, _
        txb_SampleCalPt3.TextChanged, _
        txb_SampleCalPt4.TextChanged, _
        txb_SampleCalPt5.TextChanged, _
        txb_SampleCalPt6.TextChanged, _
        txb_SampleCalPt7.TextChanged, _
        txb_SampleCalPt8.TextChanged
        ' Do nothing if the text change comes from data rendering
        If m_IsRendering Then Return
    End Sub

    ''' <summary>
    ''' Position in m_txbCalPtSampleLoad is the point index, with 0 as the zero point. Returns -1
    ''' when the textbox is not found.
    ''' </summary>
    Private Function CalGetPtIdxFromTxbSampleLoad(ByVal TxbSampleLoad As TextBox) As Integer
        Dim Idx As Integer
        For Idx = 0 To m_txbCalPtSampleLoad.GetUpperBound(0)
            If TxbSampleLoad.Name = m_txbCalPtSampleLoad(Idx).Name Then
                Return Idx
            End If
        Next
        Return -1
    End Function

    Private Sub SampleCalPt_Validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
        txb_SampleCalPt1.Validated, _
        txb_SampleCalPt2.Validated, _
        txb_SampleCalPt3.Validated, _
        txb_SampleCalPt4.Validated, _
        txb_SampleCalPt5.Validated, _
        txb_SampleCalPt6.Validated, _
        txb_SampleCalPt7.Validated, _
        txb_SampleCalPt8.Validated

        ' Same scaling and reformatting as Range_Validated, applied to the sample weight of the
        ' point matched to the textbox.
        Dim CalPtIdx As Integer = CalGetPtIdxFromTxbSampleLoad(CType(sender, TextBox))
        If CalPtIdx <> -1 Then
            m_SetupDataEdited.CalPointSampleWeight(PlatformSelectedIdx, CalPtIdx) = Text2Int(sender.text) * Power10(m_SetupDataEdited.DecimalCount(PlatformSelectedIdx, False))
            sender.Text = m_SetupDataEdited.CalPointSampleWeightFormattedWithDecimals(PlatformSelectedIdx, CalPtIdx)
            UpdateTouchedValues(True)
        End If
    End Sub

#Region "Equalization"
#Region "Equalisation helper functions"


    ''' <summary>
    ''' Returns the 1-based number of the single clearly loaded channel, or 0. The candidate is the
    ''' channel whose ADC offset from zero is largest and above the platform's MinLoadAdcPoints.
    ''' Every other channel must then be at most a third of it. Example: threshold 100 and offsets
    ''' 900, 200, 50 give ratios 4.5 and 18, so 1 is returned. If the second offset were 400, the
    ''' ratio 2.25 &lt; 3 would return 0.
    ''' </summary>
    Protected Function EquFindLoadedChannelNo() As Integer
        Dim NumOfChannels As Integer
        Dim MaxAdcOffsetFromZero As Integer
        Dim ChannelNoIdx As Integer
        Dim LoadedChannelIdx As Integer

        NumOfChannels = m_SetupDataEdited.ChannelCount(PlatformSelectedIdx)
        ' The load threshold comes from the config entry indexed by the selected platform's type.
        Dim MinLoadAdcPoints As Integer = m_Config.EquAutoLoadDetects(CType(m_SetupDataEdited.PlatformType(PlatformSelectedIdx), Integer)).MinLoadAdcPoints

        MaxAdcOffsetFromZero = 0
        LoadedChannelIdx = 0
        ' Find the no of the channel with the largest adc value
        For ChannelNoIdx = 1 To NumOfChannels
            Dim CurrentAdcOffsetFromZero As Integer = m_Channels(ChannelNoIdx).AdcPointsFromZero
            ' The comparison is strict, so of two equal largest offsets the first wins the first
            ' pass, and the tie then gives ratio 1, which returns 0.
            If (CurrentAdcOffsetFromZero > MinLoadAdcPoints) AndAlso (CurrentAdcOffsetFromZero > MaxAdcOffsetFromZero) Then
                MaxAdcOffsetFromZero = CurrentAdcOffsetFromZero
                LoadedChannelIdx = ChannelNoIdx
            End If
        Next

        If LoadedChannelIdx = 0 Then
            Return LoadedChannelIdx
        End If
        For ChannelNoIdx = 1 To NumOfChannels
            If ChannelNoIdx <> LoadedChannelIdx Then
                Dim Offset As Integer = m_Channels(ChannelNoIdx).AdcPointsFromZero
                ' Negative offsets also become 1, which makes the ratio large, so a channel below
                ' zero never blocks detection.
                If Offset <= 0 Then Offset = 1 ' prevent divide by zero
                Dim Ratio As Single = CSng(Math.Abs(MaxAdcOffsetFromZero / Offset))
                If Ratio < 3 Then
                    LoadedChannelIdx = 0
                    Exit For
                End If
            End If
        Next
        Return LoadedChannelIdx
    End Function

    '-------------------------------------------------------------------------------
    '  Name: EquOnLoad()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquOnLoad()
        ' Zero and Capture are placed on the Start button's spot, and the state helpers keep only
        ' one of them visible. The coefficient labels shift left by EQU_LBL_OFFSET on every call.
        but_EquZero.Location = but_EquStart.Location
        but_EquCapture.Location = but_EquStart.Location
        lbl_EquCoefficient.Left -= EQU_LBL_OFFSET
        Dim EquCoeffHand As Label
        For Each EquCoeffHand In m_EquLblCoeff
            EquCoeffHand.Left -= EQU_LBL_OFFSET
        Next
        EquSetState(EquState.Init)
    End Sub

    '-------------------------------------------------------------------------------
    '  Name: EquChekMarkHideAll()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquChekMarkHideAll()
        ' Hides every check mark up to the array bound, not only those of active channels.
        Dim ChannelIdx As Integer
        For ChannelIdx = 0 To m_EquLblCheck.GetUpperBound(0)
            m_EquLblCheck(ChannelIdx).Hide()
        Next
        lbl_EquErrorMark.Visible = False
    End Sub
    '-------------------------------------------------------------------------------
    '  Name: EquHideAllChannels()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquHideAllChannels()
        ' Hides the check marks and the error mark through EquChekMarkHideAll.
        EquChekMarkHideAll()
        Dim EquChannelIdx As Byte
        For EquChannelIdx = 0 To CType(m_EquLblChannel.GetUpperBound(0), Byte)

        Next
    End Sub

    '-------------------------------------------------------------------------------
    '  Name: EquAdcPointsShow()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquAdcPointsShow(ByVal ShowIt As Boolean)
        ' Sets the ADC points header and every ADC points label to the same visibility.
        Dim EquAdcHand As Label
        lbl_EquAdcPoints.Visible = ShowIt
        For Each EquAdcHand In m_EquLblAdcPoints
            EquAdcHand.Visible = ShowIt
        Next
    End Sub

    '-------------------------------------------------------------------------------
    '  Name: EquBlankAdcPoints()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquBlankAdcPoints()
        ' Only the labels of active channels, 0 to GetNumOfChannels() - 1, are blanked.
        Dim ChannelIdx As Integer
        For ChannelIdx = 0 To GetNumOfChannels() - 1
            m_EquLblAdcPoints(ChannelIdx).Text = ""
        Next

    End Sub

    '-------------------------------------------------------------------------------
    '  Name: EquCoeffShow()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquCoeffShow(ByVal ShowIt As Boolean)
        ' The coefficient column and the ADC points column are exclusive, so showing one hides the
        ' other.
        Dim EquCoeffHand As Label
        EquAdcPointsShow(Not ShowIt)
        lbl_EquCoefficient.Visible = ShowIt
        For Each EquCoeffHand In m_EquLblCoeff
            EquCoeffHand.Visible = ShowIt
        Next

    End Sub

    '-------------------------------------------------------------------------------
    '  Name: EquRetrieveAndRenderCoeff()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquRetrieveAndRenderCoeff()
        ' Queries EQUCOEFF? for each 0-based channel and stores answer field 1 in both copies. A
        ' query that fails leaves that channel's earlier value, and the render happens regardless.
        Dim Channel As Byte
        For Channel = 0 To CByte(GetNumOfChannels() - 1)
            If Connection.TxAndWaitOk("EQUCOEFF?", CStr(Channel)) Then
                m_SetupDataReceived.EqualizCoeff(PlatformSelectedIdx, Channel) = Connection.GetAnswer(1)
                m_SetupDataEdited.EqualizCoeff(PlatformSelectedIdx, Channel) = m_SetupDataReceived.EqualizCoeff(PlatformSelectedIdx, Channel)
            End If
        Next
        RenderEquCoeff(m_SetupDataEdited, PlatformSelectedIdx, True)
    End Sub

    '-------------------------------------------------------------------------------
    '  Name: EquShowChannels()
    '  Desc: 
    '
    ' Inputs: ShowCoeff - if True show alternate coeff labels instead of adc points
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquShowChannels(ByVal ShowCoeff As Boolean, Optional ByVal HideCheckMarks As Boolean = True)
        Dim ChannelIdx As Integer
        If HideCheckMarks Then EquChekMarkHideAll()
        ' With no channels only the headers are hidden, and the per-channel labels and buttons are
        ' left as they were.
        If GetNumOfChannels() <= 0 Then
            lbl_EquChannel.Visible = False
            lbl_EquAdcPoints.Visible = False
            lbl_EquCoefficient.Visible = False
            Exit Sub
        End If
        For ChannelIdx = 0 To GetNumOfChannels() - 1
            m_EquLblChannel(ChannelIdx).Visible = True
            m_EquLblCoeff(ChannelIdx).Visible = ShowCoeff
            m_EquLblAdcPoints(ChannelIdx).Visible = Not ShowCoeff
        Next ChannelIdx
        ' make the others invisible
        ' Attention ! max Eq id 16
        For ChannelIdx = GetNumOfChannels() To m_EquLblChannel.GetUpperBound(0)
            m_EquLblChannel(ChannelIdx).Visible = False
            m_EquLblAdcPoints(ChannelIdx).Visible = False
            m_EquLblCoeff(ChannelIdx).Visible = False
        Next
        ' Centres the panel for up to 16 rows of 16 pixels each. Example: 4 channels gives (16 -
        ' 4) \ 2 = 6 rows, so the panel moves down 96 pixels.
        pnl_EquChannels.Top = m_EquPanelChannelsTop + ((16 - GetNumOfChannels()) \ 2) * 16
        lbl_EquChannel.Visible = True
        lbl_EquCoefficient.Visible = ShowCoeff
        lbl_EquAdcPoints.Visible = Not ShowCoeff
        but_EquAbort.BringToFront()
        but_EquZero.BringToFront()
        but_EquCapture.BringToFront()
        ' Equalization can start only with two or more channels.
        but_EquStart.Enabled = GetNumOfChannels() > 1

    End Sub
    '-------------------------------------------------------------------------------
    '  Name: EquShowButtonStart()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquShowButtonStart()
        ' Shows Start in place of Capture; the two buttons share one spot.
        but_EquCapture.Visible = False
        but_EquStart.Visible = True
    End Sub
    '-------------------------------------------------------------------------------
    '  Name: EquShowButtonCapture()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquShowButtonCapture()
        ' Shows Capture in place of Start.
        but_EquStart.Visible = False
        but_EquCapture.Visible = True
    End Sub
    '-------------------------------------------------------------------------------
    '  Name: EquLayoutInit()
    '  Desc: Real Initialisation done first time and when EQUINIT given. Hides all channels
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquLayoutInit()
        ' Puts back the idle layout: coefficient column shown, Start as the only button, arrow
        ' hidden.
        EquShowChannels(True)
        but_EquZero.Visible = False
        but_EquStart.Visible = True
        but_EquCapture.Visible = False
        but_EquAbort.Visible = False
        m_EquArrow.Show(False, False)
    End Sub
#End Region
#Region "Equalisation UI State Machine"
    '-------------------------------------------------------------------------------
    '  Name: EquSetState()
    '  Desc: Manages the state machine in Eq
    '
    ' Inputs: NewState = the new state of the equalisation state machine
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquSetState(ByVal NewState As EquState)
        ' The Static local keeps the previous state between calls on this form, so Started can
        ' tell whether it follows Completed.
        Static OldState As EquState = EquState.Init

        ' m_EquState is set before handling, so the nested calls from Failed and Aborted overwrite
        ' it. OldState then ends as the outer state, for example Failed, while m_EquState is
        ' Completed.
        m_EquState = NewState
        ' Entering this state
        Select Case NewState
            Case EquState.Init
                EquLayoutInit()

            Case EquState.Started
                ' Started puts the layout in capture mode with ADC points shown. When
                ' m_EquLoadedChannel is nonzero the zero message is shown with arguments True and
                ' 3 instead of False and -1.
                AppSetState(MyState.Equalizing)

                If OldState = EquState.Completed Then
                    EquLayoutInit()
                End If
                m_EquArrow.Show(False, False)
                but_EquStart.Visible = False
                but_EquZero.Visible = True
                EquChekMarkHideAll()
                but_EquCapture.Enabled = False
                but_EquAbort.Visible = True
                EquShowChannels(False, True)
                ' Display msg
                If (m_EquLoadedChannel = 0) Then
                    ShowMessage("_CalZeroMsg", "", False, -1)
                Else
                    ShowMessage("_CalZeroMsg", "", True, 3)
                End If
                ' Stop the periodic calls for maint2
                Connection.PeriodicRequestStop()

                ' Start Collection of channel value
                ' Chan number should start at 0 (think Kermit index)
                m_ChannelNoRx = 1
                ' Any running periodic request is stopped first. Then CHFILTERED? is polled for
                ' the 0-based channel derived from m_ChannelNoRx, with OnRxFilteredDelegate as the
                ' handler and 200 as the period argument.
                Connection.PeriodicRequestStart("CHFILTERED?," & CStr(m_ChannelNoRx - 1), AddressOf OnRxFilteredDelegate, Nothing, 200, False)

            ' ZeroDone sets up channel capture from channel 1, with the arrow 4 pixels above the
            ' first channel row. It then replaces itself with Channels, so ZeroDone never remains
            ' in m_EquState.
            Case EquState.ZeroDone
                but_EquZero.Visible = False
                but_EquCapture.Visible = True
                m_EquCurrentChannel = 0
                cbx_DisplayChannel.SelectedIndex = 1
                m_EquArrow.Top = lbl_EquCh1.Top - 4
                ShowMessage("_EquPointMsg", "", False, -1)
                ' The channels are captured from here on.
                NewState = EquState.Channels
                m_EquState = NewState
            ' Failed shows its message and then passes straight to Completed through a nested
            ' call.
            Case EquState.Failed
                m_EquArrow.Show(False, False)
                ShowMessageThenRestore("_EquFailedMsgBoxText", "", True, -1, 3000, True)
                EquSetState(EquState.Completed)

            ' Aborted ends the app's equalizing state and then passes straight to Init through a
            ' nested call, which resets the layout.
            Case EquState.Aborted
                m_EquArrow.Show(False, True)
                AppSetState(MyState._EqualizingEnd)
                EquSetState(EquState.Init)

            ' Completed ends the app's equalizing state and leaves only the Start button visible.
            Case EquState.Completed
                AppSetState(MyState._EqualizingEnd)
                m_EquArrow.Show(False, True)
                but_EquZero.Visible = False
                but_EquCapture.Visible = False
                but_EquAbort.Visible = False
                but_EquStart.Visible = True
            Case Else
        End Select
        OldState = NewState
    End Sub
    '-------------------------------------------------------------------------------
    '  Name: EquIsInProgress()
    '  Desc: Self-Explanatory
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Function EquIsInProgress() As Boolean
        ' Because Failed and Aborted pass straight to Completed and Init, only Started and
        ' Channels count as in progress after a call returns.
        Return (m_EquState <> EquState.Init) And (m_EquState <> EquState.Completed)
    End Function

#End Region
#Region "Equalization UI Check Marks and Error Mark"
    '-------------------------------------------------------------------------------
    '  Name: EquOnChannelDone()
    '  Desc: Self-Explanatory
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquOnChannelDone(ByVal ChannelNo As Byte)
        ' Takes a 1-based channel number. All active check marks are raised so they stay above the
        ' other labels.
        m_EquLblCheck(ChannelNo - 1).Visible = True
        Dim ChannelIdx As Integer
        For ChannelIdx = 0 To m_SetupDataEdited.ChannelCount(PlatformSelectedIdx) - 1
            m_EquLblCheck(ChannelIdx).BringToFront()
        Next
    End Sub
    '-------------------------------------------------------------------------------
    '  Name: EquIsChannelDone()
    '  Desc: True iff the given channel number is currently done 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Function EquIsChannelDone(ByVal ChannelNo As Integer) As Boolean
        ' The range test runs before the label lookup through AndAlso, so channel 0 or a number
        ' above the count returns False without indexing.
        Return ((1 <= ChannelNo) And (ChannelNo <= m_SetupDataEdited.ChannelCount(PlatformSelectedIdx))) AndAlso m_EquLblCheck(ChannelNo - 1).Visible
    End Function
    '-------------------------------------------------------------------------------
    '  Name: EquIsAllChannelsDone()
    '  Desc: True iff all channels are currently done
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Function EquIsAllChannelsDone() As Boolean
        ' Checks only active channels. With zero channels it returns True.
        Dim ChannelIdx As Integer
        For ChannelIdx = 0 To GetNumOfChannels() - 1
            If Not m_EquLblCheck(ChannelIdx).Visible Then
                Return False
            End If
        Next
        Return True
    End Function

    '-------------------------------------------------------------------------------
    '  Name: EquErrorMark()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Sub EquErrorMark(ByVal ChannelIdx As Byte)
        ' Takes a 0-based index, unlike EquOnChannelDone, and moves the single error label onto
        ' that channel's check-mark position.
        lbl_EquErrorMark.Location = m_EquLblCheck(ChannelIdx).Location
        lbl_EquErrorMark.Visible = True
        lbl_EquErrorMark.BringToFront()
    End Sub
#End Region
#Region "Equalization UI Arrow"
    '-------------------------------------------------------------------------------
    '  Name: EquArrowMoveToChannel()
    '  Desc: 
    '
    ' Inputs: 
    '
    ' Return: 
    '
    '-------------------------------------------------------------------------------
    Protected Function EquArrowMoveToChannel(ByVal ChannelNo As Integer) As Boolean
        ' Takes a 1-based channel number and passes no completion callback, returning whatever
        ' MoveTo returns.
        Return m_EquArrow.MoveTo(m_EquLblCheck(ChannelNo - 1).Top, Nothing)
    End Function

#End Region

#End Region


End Class
