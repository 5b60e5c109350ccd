Option Explicit On

Partial Public Class CaToolForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Updates the touched values, based on setup data received and verified
    ''' values.
    ''' </summary>
    ''' <param name="TouchCalibSamplesToo">If True, touch also calibration sample weights </param>
    ''' <remarks>
    ''' Calls TouchItem for all setup data labels, to mark them as not modified
    ''' or modified.
    ''' </remarks>
    Protected Sub UpdateTouchedValues(Optional ByVal TouchCalibSamplesToo As Boolean = True)

        ' Nothing is marked when no setup data has been received, no platform is selected or the
        ' received data has no platform. The labels then keep whatever marks they had.
        If Not m_SetupDataReceived Is Nothing AndAlso (PlatformSelectedIdx <> -1 _
           And m_SetupDataReceived.PlatformCount <> 0) Then

            TouchItem(lbl_DigitalCellBrand, Not (m_SetupDataEdited.DigitalCellBrandValueId = m_SetupDataReceived.DigitalCellBrandValueId))
            TouchItem(lbl_UserZoneG, m_SetupDataEdited.UseZoneG <> m_SetupDataReceived.UseZoneG)

            TouchItem(lbl_NumberOfPlatforms, Not (m_SetupDataEdited.PlatformCount = m_SetupDataReceived.PlatformCount))

            TouchItem(lbl_CalZoneG, m_SetupDataEdited.CalZoneG(PlatformSelectedIdx) <> m_SetupDataReceived.CalZoneG(PlatformSelectedIdx))
            TouchItem(lbl_NumberOfChannels, Not (m_SetupDataEdited.ChannelCount(m_Preferences.PlatformSelectedIndex) = m_SetupDataReceived.ChannelCount(m_Preferences.PlatformSelectedIndex)))
            TouchItem(lbl_WeightUnit, Not (m_SetupDataEdited.WeightUnit(PlatformSelectedIdx) = m_SetupDataReceived.WeightUnit(PlatformSelectedIdx)))
            TouchItem(lbl_DecimalDigits, Not (m_SetupDataEdited.DecimalCount(PlatformSelectedIdx, False) = m_SetupDataReceived.DecimalCount(PlatformSelectedIdx, False)))
            TouchItem(lbl_PlatformType, Not (m_SetupDataEdited.PlatformType(PlatformSelectedIdx) = m_SetupDataReceived.PlatformType(PlatformSelectedIdx)))
            TouchItem(lbl_Filter, Not m_SetupDataEdited.IsSameFilter(m_SetupDataReceived, PlatformSelectedIdx))

            TouchItem(lbl_MultiRange, Not (m_SetupDataEdited.Multirange(PlatformSelectedIdx) = m_SetupDataReceived.Multirange(PlatformSelectedIdx)))
            TouchItem(lbl_NumRanges, Not (m_SetupDataEdited.RangeCount(PlatformSelectedIdx) = m_SetupDataReceived.RangeCount(PlatformSelectedIdx)))
            Dim i As Integer
            Dim RangeTouched As Boolean = False
            Dim DivTouched As Boolean = False
            Dim RangeItemTouched(2) As Boolean
            ' The bound is the larger of both upper bounds, so a range present on only one side is
            ' still compared and marked. RangeItemTouched has slots 0 to 2.
            For i = 0 To Math.Max(m_SetupDataEdited.RangeUpperBound(PlatformSelectedIdx), _
                                  m_SetupDataReceived.RangeUpperBound(PlatformSelectedIdx))
                RangeItemTouched(i) = False
                If m_SetupDataEdited.Range(PlatformSelectedIdx, i) <> _
                   m_SetupDataReceived.Range(PlatformSelectedIdx, i) Then

                    ' A range label is marked when either its value or its division differs.
                    ' lbl_Range and lbl_Div track the two kinds of change separately.
                    RangeItemTouched(i) = True
                    RangeTouched = True
                End If
                If m_SetupDataEdited.Div(PlatformSelectedIdx, i) <> _
                    m_SetupDataReceived.Div(PlatformSelectedIdx, i) Then

                    RangeItemTouched(i) = True
                    DivTouched = True
                End If

                TouchItem(m_lblRanges(i), RangeItemTouched(i))
            Next i
            TouchItem(lbl_Range, RangeTouched)
            TouchItem(lbl_Div, DivTouched)


            If TouchCalibSamplesToo Then

                TouchItem(lbl_CalPointCount, m_SetupDataEdited.CalPointCount(PlatformSelectedIdx) <> m_SetupDataReceived.CalPointCount(PlatformSelectedIdx))

                Dim WeightTouched As Boolean = False
                Dim AdcTouched As Boolean = False

                ' Only points 1 to the edited count are compared. Point 0 has no label here, and
                ' labels beyond the edited count keep the marks they had.
                For i = 1 To m_SetupDataEdited.CalPointCount(PlatformSelectedIdx)
                    If m_SetupDataEdited.CalPointSampleWeight(PlatformSelectedIdx, i) <> _
                        m_SetupDataReceived.CalPointSampleWeight(PlatformSelectedIdx, i) Then

                        TouchItem(m_lblCalPt(i), True)
                        WeightTouched = True
                    Else

                        TouchItem(m_lblCalPt(i), False)
                    End If
                    If m_SetupDataEdited.CalPointAdcValue(PlatformSelectedIdx, i) <> _
                        m_SetupDataReceived.CalPointAdcValue(PlatformSelectedIdx, i) Then

                        TouchItem(m_lblCalPtR(i), True)
                        AdcTouched = True
                    Else

                        TouchItem(m_lblCalPtR(i), False)
                    End If
                Next i

                TouchItem(lbl_CalSampleLoad, WeightTouched)
                TouchItem(lbl_CalAdcPoints, AdcTouched)
                ' The mV/V column is derived from the ADC values, so it is marked whenever any ADC
                ' value differs.
                TouchItem(lbl_CalPointsMvv, AdcTouched)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Transmits calibration data
    ''' </summary>
    ''' <param name="SetupDataSrc">Where to get the data from</param>
    ''' <param name="PlatformIdx">Index of platform</param>
    ''' <returns>True for success, False otherwise</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function TransmitCalibrationData(ByVal SetupDataSrc As SetupData, _
                                             ByVal PlatformIdx As Integer) As Boolean

        Dim RetVal As Boolean

        ' The platform is selected first so that the commands below apply to it.
        RetVal = VerifyTxOk(Connection.TxAndWaitOk("PL", PlatformIdx))
        If Not RetVal Then

            Return False
        End If

        RetVal = VerifyTxOk(Connection.TxAndWaitOk("CALZONE", m_SetupDataEdited.CalZoneG(PlatformSelectedIdx)))
        If Not RetVal Then

            Return False
        End If

        ' CALINIT must come before the points and CALEND after them. Any failure returns at once,
        ' and CALEND is then not sent.
        RetVal = VerifyTxOk(Connection.TxAndWaitOk("CALINIT"))
        If Not RetVal Then

            Return False
        End If

        Dim CalPointIdx As Integer

        ' The loop is inclusive and starts at index 0, so CalPointCount + 1 points are sent. For a
        ' count of 3, points 0, 1, 2 and 3 go out between CALINIT and CALEND.
        For CalPointIdx = 0 To SetupDataSrc.CalPointCount(PlatformIdx)

            RetVal = VerifyTxOk(Connection.TxAndWaitOk( _
                "CALPOINT", _
                CalPointIdx, _
                SetupDataSrc.CalPointSampleWeight(PlatformIdx, CalPointIdx), _
                SetupDataSrc.CalPointAdcValue(PlatformIdx, CalPointIdx) _
            ))
            If Not RetVal Then

                ErrorManager.ReportMessage("TxAndWaitOk() failed to transmit " & _
                                           "calibration point in TransmitCalibrationData()")

                Return False
            End If
        Next CalPointIdx

        ' The CALEND result becomes the function result.
        Return VerifyTxOk(Connection.TxAndWaitOk("CALEND"))

    End Function


    ''' <summary>
    ''' Transmits platform data
    ''' </summary>
    ''' <param name="SetupDataSrc">Where to get the data from</param>
    ''' <param name="PlIdx">Index of platform</param>
    ''' <param name="IncludeCalibrationData">If True, calibration data is included; True by default</param>
    ''' <returns>True for success, False otherwise</returns>
    ''' <remarks>Platform must be selected afterwards</remarks>
    Private Function TransmitPlatformData(ByVal SetupDataSrc As SetupData, _
                                          ByVal PlIdx As Integer, _
                                          Optional ByVal _
                                          IncludeCalibrationData As Boolean = True) As Boolean

        ' Any failed command makes the result False, but the following ones are still sent.
        Dim RetVal As Boolean = PlatformSelect(PlIdx, False)

        ' If platform switch succsessful transmit platform data
        If RetVal Then

            ' If platform type has been modified, transmit the new value
            If m_SetupDataEdited.PlatformType(PlIdx) <> m_SetupDataReceived.PlatformType(PlIdx) Then

                ' Only fields that differ from m_SetupDataReceived are sent, so that copy must
                ' match what the instrument holds. Each field is sent on its own, and a failed
                ' command does not stop the following ones.
                RetVal = VerifyTxOk( _
                    Connection.TxAndWaitOk("CHTYPE", CInt(m_SetupDataEdited.PlatformType(PlIdx))) _
                ) And RetVal
            End If


            ' If channel number has been modified, transmit the new value
            If m_SetupDataEdited.ChannelCount(PlIdx) <> m_SetupDataReceived.ChannelCount(PlIdx) Then

                RetVal = VerifyTxOk( _
                    Connection.TxAndWaitOk("CHNUM", m_SetupDataEdited.ChannelCount(PlIdx)) _
                ) And RetVal
            End If

            ' If weight unit has been modified, transmit the new value
            If m_SetupDataEdited.WeightUnit(PlIdx) <> m_SetupDataReceived.WeightUnit(PlIdx) Then

                RetVal = VerifyTxOk( _
                    Connection.TxAndWaitOk("UM", m_SetupDataEdited.WeightUnit(PlIdx)) _
                ) And RetVal
            End If

            ' If decimal digit number has been modified, transmit the new value
            If m_SetupDataEdited.DecimalCount(PlIdx, False) <> m_SetupDataReceived.DecimalCount(PlIdx, False) Then

                RetVal = VerifyTxOk( _
                    Connection.TxAndWaitOk("DECPOS", m_SetupDataEdited.DecimalCount(PlIdx, False)) _
                ) And RetVal
            End If

            ' If calibration zone has been modified, transmit the new value
            If m_SetupDataEdited.CalZoneG(PlIdx) <> m_SetupDataReceived.CalZoneG(PlIdx) Then

                RetVal = VerifyTxOk( _
                    Connection.TxAndWaitOk("CALZONE", m_SetupDataEdited.CalZoneG(PlIdx)) _
                ) And RetVal
            End If

            ' If multirange has been modified, transmit the new value
            If m_SetupDataEdited.Multirange(PlIdx) <> m_SetupDataReceived.Multirange(PlIdx) Then

                RetVal = VerifyTxOk( _
                    Connection.TxAndWaitOk("MULRANGE", m_SetupDataEdited.Multirange(PlIdx)) _
                ) And RetVal
            End If

            ' If filtering parameters have been modified, transmit the new values
            If Not m_SetupDataEdited.IsSameFilter(m_SetupDataReceived, PlIdx) Then

                ' TRIM is sent only after RATE has been accepted.
                If VerifyTxOk( _
                    Connection.TxAndWaitOk("RATE", m_SetupDataEdited.FilterRate(PlIdx)) _
                ) Then

                    RetVal = VerifyTxOk( _
                        Connection.TxAndWaitOk("TRIM", _
                                               m_SetupDataEdited.FilterWindowSize(PlIdx), _
                                               m_SetupDataEdited.FilterAverageSize(PlIdx), _
                                               m_SetupDataEdited.FilterPitSize(PlIdx) _
                    )) And RetVal
                Else
                    RetVal = False
                End If
            End If

            ' Transmit ranges and divisions for this platform
            RetVal = TxRange(PlIdx) And RetVal

            ' Transmit calibration data if requested by caller
            If IncludeCalibrationData Then

                RetVal = TransmitCalibrationData(m_SetupDataEdited, PlIdx) And RetVal
            End If
        End If
        Return RetVal
    End Function


    ''' <summary>
    ''' Transmits all platform data
    ''' </summary>
    ''' <param name="SetupDataSrc">Where to get the data from</param>
    ''' <param name="Verify">If true, verify that setupData can be received and then render</param>
    ''' <param name="IncludeCalibrationDataCurrentPlatform">If True, calibration data for current platform included</param>
    ''' <returns>True for success, False otherwise</returns>
    ''' <remarks></remarks>
    Private Function TransmitAllData(ByVal SetupDataSrc As SetupData, _
                                     Optional ByVal Verify As Boolean = True, _
                                     Optional ByVal _
                                     IncludeCalibrationDataCurrentPlatform As Boolean = True) As Boolean
        ' Suspend periodic data request
        Connection.PeriodicRequestSuspend()

        Dim RetVal As Boolean

        RetVal = True

        ' Transmit the digital cell brand
        If Not VerifyTxOk(Connection.TxAndWaitOk("DCBRAND", m_SetupDataEdited.DigitalCellBrandValueId)) Then

            Connection.PeriodicRequestResume()
            Return False
        End If

        ' Transmit the number of plaforms
        If Not VerifyTxOk(Connection.TxAndWaitOk("PLNUM", m_SetupDataEdited.PlatformCount)) Then

            Connection.PeriodicRequestResume()
            Return False
        End If


        ' TransmitPlatformData switches platforms on the instrument, so the selection is saved
        ' here and restored after the loop.
        Dim CurPlatIdx As Integer = PlatformSelectedIdx

        ' If platform-specific configuration has been modified, transmit the new values
        Dim i As Integer

        For i = 0 To SetupDataSrc.PlatformUpperBound

            Dim IncludeCalibrationData As Boolean

            ' The caller decides only for the current platform. Other platforms always get their
            ' calibration data when it is valid.
            If i = PlatformSelectedIdx Then

                IncludeCalibrationData = IncludeCalibrationDataCurrentPlatform
            Else

                ' Transmit data for other platforms anyway
                IncludeCalibrationData = True
            End If

            ' Platforms for which SetupDataSrc(i) is False are skipped entirely.
            If SetupDataSrc(i) Then

                ' Calibration data is sent only when IsCalibrationDataValid holds for that
                ' platform, whatever IncludeCalibrationData says. A failed platform makes the result
                ' False.
                If Not TransmitPlatformData(SetupDataSrc, i, IncludeCalibrationData _
                    And CBool(SetupDataSrc.IsCalibrationDataValid(i))) Then RetVal = False
            End If
        Next 'i

        ' Restore platform selection
        PlatformSelect(CurPlatIdx, False)


        ' USEZONE applies to all platforms and is sent once, after the platform loop and the
        ' restored selection.
        If Not VerifyTxOk(Connection.TxAndWaitOk("USEZONE", m_SetupDataEdited.UseZoneG)) Then
            Connection.PeriodicRequestResume()
            Return False
        End If


        ' Reload values to verify
        If Verify Then
            ' A failed re-read makes the result False, but the touched marks are still refreshed
            ' and periodic requests still resume.
            If Not ReceiveAndRenderAllSetupData(False, True, IncludeCalibrationDataCurrentPlatform, CurPlatIdx) Then
                RetVal = False
            End If
        End If

        ' Restore UI touched status to conceal changes
        UpdateTouchedValues(IncludeCalibrationDataCurrentPlatform)

        Connection.PeriodicRequestResume()

        Return RetVal

    End Function


    Private Sub Transmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles but_Transmit.Click

        ' Ask for confirmation if data is invalid
        If Not m_SetupDataEdited.IsValid Then

            ' Confirmation is asked before BusyBegin, so declining leaves no busy state to
            ' release.
            If MsgBox(GetTranslatedText("_TransmitInvalidConfirm"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                Return
            End If
        End If

        ' A successful BusyBegin is paired with the BusyEnd at the end of this handler.
        If Not BusyBegin(sender.Name) Then Return

        ' Tell user we are transmitting data
        ShowMessage("_TransmittingData", "", False, -1)

        ' Transmit all data
        If TransmitAllData(m_SetupDataEdited, True, True) Then

            ShowMessage("_TransmittingDataOk", "", False, -1)
        Else

            ErrorManager.ReportMessage("TransmitAllData() returned False in Transmit_Click()")
        End If

        BusyEnd()
    End Sub


    Private Sub Save_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles but_SaveOnInstrument.Click

        ' If unsent modification exist, ask for confirmation
        If m_SetupDataEdited <> m_SetupDataReceived Then

            If MsgBox(GetTranslatedText("_UnsentChangesConfirm"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                ' User not happy about this situation, give up.
                Return
            End If

            ' The busy state is taken and released around the transmit, then taken again for SAVE.
            ' SAVE is sent even when the transmit failed.
            If BusyBegin(sender.Name) Then

                ' Transmit unsent changes before saving
                If Not TransmitAllData(m_SetupDataEdited, True, True) Then
                    ErrorManager.ReportMessage("TransmitAllData() returned False in Save_Click()")
                End If

                BusyEnd()
            End If
        End If

        If Not BusyBegin(sender.Name) Then Return

        ' Transmit SAVE command
        If VerifyTxOk(Connection.TxAndWaitOk("SAVE")) Then
            ' The reload uses the platform shown in the selector. m_SetupDataReceivedFirst is
            ' overwritten only when SAVE is accepted.
            ReceiveAndRenderAllSetupData(False, True, True, cbx_PlatformSelect.SelectedIndex)

            'Saving was succsessful, overwrite mirror
            m_SetupDataReceived.CopyTo(m_SetupDataReceivedFirst)

            ShowMessage("_SavedOnInstrumentOk", "", False, -1)
        End If

        BusyEnd()

    End Sub


    Private Sub UpdatePlatformSelectCombo(ByVal PlatformCount)
        ' The list is rebuilt only when the count changes, so the current selection survives
        ' re-rendering with the same count. When it is rebuilt, PlatformCount must be at least 1,
        ' because SelectedIndex 0 on an empty list throws.
        If PlatformCount <> cbx_PlatformSelect.Items.Count Then
            If Not cbx_PlatformSelect.Items.Count = 0 Then

                cbx_PlatformSelect.Items.Clear()
            End If

            'Add items to the combo
            Dim i As Integer
            For i = 1 To CInt(PlatformCount)
                cbx_PlatformSelect.Items.Add(CStr(i))
            Next i

            'Disable the combo
            cbx_PlatformSelect.Enabled = False

            'Select 1st item
            cbx_PlatformSelect.SelectedIndex = 0

            'Enable the combo if there is more than 1 item
            cbx_PlatformSelect.Enabled = cbx_PlatformSelect.Items.Count > 1
        End If
    End Sub


    Private Sub RenderSetupDataInstrument(ByVal SetupDataSrc As SetupData)
        RenderLegalForTrade(SetupDataSrc)
        UpdatePlatformCountCombo(SetupDataSrc.PlatformNumMax, SetupDataSrc.PlatformCount)
        UpdatePlatformSelectCombo(SetupDataSrc.PlatformCount)

        lbl_HardwareID_Value.Text = m_Config(CInt(SetupDataSrc.HardwareId))
        lbl_SerialNumber_Value.Text = SetupDataSrc.SerialNumber
        lbl_ApplicationVer_Value.Text = SetupDataSrc.ApplicationVersion

        ' Show common values applying to all platforms (all channels are affected)
        ' they are common for all platforms

        txb_UseZoneG.Text = SetupDataSrc.UseZoneG

        ' The list index follows the received data's CommonLibVersion, even when SetupDataSrc is
        ' the edited copy.
        m_DigitalCellListIndex = m_Config.DigitalCellListIndexFromCommonLibVersion(m_SetupDataReceived.CommonLibVersion)

        'Disable combo to avoid changes from updating
        cbx_DigitalCellBrand.Enabled = False

        'Update values
        cbx_DigitalCellBrand.Items.Clear()
        If Not IsNothing(m_Config.DigitalCellLists) Then

            'Render entries from given list
            For Each DigitalCellBrand As CaToolConfig.DigitalCellBrand In _
                m_Config.DigitalCellLists(m_DigitalCellListIndex).DigitalCellBrands

                'Render each entry
                cbx_DigitalCellBrand.Items.Add(DigitalCellBrand.Name)
            Next

            'Enable the combo
            cbx_DigitalCellBrand.Enabled = True
        End If

        ' Value ids at or beyond the number of listed brands deselect the combo. Otherwise the id
        ' is mapped to a list position.
        If SetupDataSrc.DigitalCellBrandValueId < cbx_DigitalCellBrand.Items.Count Then
            cbx_DigitalCellBrand.SelectedIndex = CInt(m_Config.DigitalCellBrandIndexFromCodeValue(m_DigitalCellListIndex, SetupDataSrc.DigitalCellBrandValueId))
        Else
            ' Invalid index, deselect
            cbx_DigitalCellBrand.SelectedIndex = -1
        End If

        ' Set Filter Group based on Indicator Model
        m_FilterMgr.SetGroupId(m_Config.GetFilterGroupIdFromHwId(CInt(SetupDataSrc.HardwareId)))

        ' Show or hide filter coefficient boxes based on Filter Group
        Dim IsVisible As Boolean = m_FilterMgr.IsAnyFilterAvailable
        ' m_ShowFilter gates RenderPlatformFilter, so the instrument part must be rendered before
        ' the platform part, as RenderSetupData does.
        lbl_Filter.Visible = IsVisible
        lbl_FilterEqu.Visible = IsVisible
        lbl_FilterCal.Visible = IsVisible
        cbx_Filter.Visible = IsVisible
        cbx_FilterEqu.Visible = IsVisible
        cbx_FilterCal.Visible = IsVisible
        m_ShowFilter = IsVisible
    End Sub


    Private Sub RenderEquCoeff(ByVal SetupDataSrc As SetupData, _
                               ByVal PlatformIdx As Integer, _
                               Optional ByVal HideCheckMarks As Boolean = True)
        ' Show all channels previously there
        Dim ch As Integer
        ' Channels 0 to ChannelCount - 1 are filled, and a count of 0 fills none.
        For ch = 0 To (SetupDataSrc.ChannelCount(PlatformIdx) - 1)

            m_EquLblCoeff(ch).Text = SetupDataSrc.EqualizCoeff(PlatformIdx, ch)
        Next

        EquShowChannels(True, HideCheckMarks)

    End Sub


    Private Sub RenderPlatformCalPoints(ByVal SetupDataSrc As SetupData, _
                                        ByVal PlatformIdx As Integer)
        Dim PointCount As Integer = CInt(SetupDataSrc.CalPointCount(PlatformIdx))
        cbx_CalPointCount.Enabled = False
        ' Combo index 0 stands for one point. The combo is disabled while it is set so that
        ' CalPointCount_SelectedIndexChanged, which acts only when Enabled, ignores this
        ' programmatic change.
        cbx_CalPointCount.SelectedIndex = (PointCount - 1)
        cbx_CalPointCount.Enabled = True

        ' Render adc and mvv values
        Dim i As Integer
        For i = 0 To PointCount
            m_txbCalPtConvVal(i).Text = CStr(SetupDataSrc.CalPointAdcValue(PlatformIdx, i))
            m_txbCalPtMvVal(i).Text = Util.GetMvvFromAdcAsString(SetupDataSrc.CalPointAdcValue(PlatformIdx, i)) ' Cal points, raw value
        Next 'i

        ' Clear remaining fields
        For i = (PointCount + 1) To m_txbCalPtConvVal.GetUpperBound(0)
            ' Unused points show 0 converter points and the mV/V value computed from 0.
            m_txbCalPtConvVal(i).Text = "0"
            m_txbCalPtMvVal(i).Text = Util.GetMvvFromAdcAsString(0) ' Cal points, raw value
        Next

        RenderSetupDataWithDecimals(SetupDataSrc, PlatformIdx)
        CalShowPoints(PointCount)
    End Sub


    Private Sub RenderPlatformFilter(ByVal PlatformIdx)
        If m_ShowFilter Then
            Dim FilterNameCurrent As String = m_FilterMgr.FilterFindNameByParamsOrAddCustom( _
                m_SetupDataEdited.FilterRate(PlatformIdx), _
                m_SetupDataEdited.FilterWindowSize(PlatformIdx), _
                m_SetupDataEdited.FilterAverageSize(PlatformIdx), _
                m_SetupDataEdited.FilterPitSize(PlatformIdx) _
            )

            Dim c As ComboBox

            For Each c In m_cbxFilters
                c.Items.Clear()
                If c.Items.Count = 0 Then

                    c.Items.AddRange(m_FilterMgr(m_SetupDataEdited.ChannelCount(PlatformIdx)))
                End If
                ' When FilterNameCurrent is "CUSTOM", that entry is appended once to each combo so
                ' cbx_Filter can display the name.
                If FilterNameCurrent = "CUSTOM" AndAlso c.Items(c.Items.Count - 1) <> "CUSTOM" Then
                    c.Items.Add("CUSTOM")
                End If
            Next

            cbx_Filter.Text = FilterNameCurrent
        End If

    End Sub


    Private Sub RenderSetupDataPlatform(ByVal SetupDataSrc As SetupData, _
                                        ByVal PlatformIdx As Integer, _
                                        Optional ByVal HideCheckMarks As Boolean = True)

        ' Update display channel combo
        UpdateDisplayChannelCombo(SetupDataSrc.ChannelCount(PlatformIdx))

        txb_CalZoneG.Text = SetupDataSrc.CalZoneG(PlatformIdx)


        Dim ch As Integer
        ch = SetupDataSrc.ChannelCount(PlatformIdx)
        UpdateDisplayChannelCombo(ch)
        cbx_ChannelCount.Text = CStr(ch)

        ' These combos are indexed directly by the stored values, so their item order must follow
        ' the value order.
        cbx_PlatformType.SelectedIndex = CInt(SetupDataSrc.PlatformType(PlatformIdx))
        cbx_WeightUnit.SelectedIndex = SetupDataSrc.WeightUnit(PlatformIdx)
        cbx_DecimalDigits.SelectedIndex = SetupDataSrc.DecimalCount(PlatformIdx, False)

        RenderPlatformFilter(PlatformIdx)
        RenderEquCoeff(SetupDataSrc, PlatformIdx, HideCheckMarks)
        cbx_MultiRange.Enabled = False
        cbx_MultiRange.SelectedIndex = SetupDataSrc.Multirange(PlatformIdx)
        cbx_MultiRange.Enabled = True
        cbx_RangeCount.Enabled = False
        ' A RangeCount of 1 selects index 0.
        cbx_RangeCount.SelectedIndex = SetupDataSrc.RangeCount(PlatformIdx) - 1
        cbx_RangeCount.Enabled = True

        If SetupDataSrc.Multirange(PlatformIdx) = "0" Then
            ' Single range means only first range can be edited
            cbx_RangeCount.Enabled = False
        End If

        ' Range values and divisions
        Dim r As Integer
        For r = 0 To SetupDataSrc.RangeUpperBound(PlatformIdx)

            ' This text is replaced by the formatted value when RenderPlatformCalPoints calls
            ' RenderSetupDataWithDecimals below. The decimal formatting there is what finally
            ' stays in the box.
            m_txbRanges(r).Text = CStr(SetupDataSrc.Range(PlatformIdx, r))   ' Current range  (this one has the settings applied) 
            Dim Div = SetupDataSrc.Div(PlatformIdx, r)              ' Divisions for chosen range 
            m_cbxDiv(r).Enabled = False
            ' A division of 0 leaves the combo without a selection.
            If Div = 0 Then
                m_cbxDiv(r).SelectedIndex = -1
            Else
                m_cbxDiv(r).Text = CStr(Div)
            End If
            m_cbxDiv(r).Enabled = True

        Next

        RenderPlatformCalPoints(SetupDataSrc, PlatformIdx)
        If HideCheckMarks Then
            CalCheckMarkHideAll()
        End If
        ' Marks are refreshed last, once every field holds the SetupDataSrc values.
        UpdateTouchedValues(True)
    End Sub


    ''' <summary>
    ''' Renders the range and sample weight data
    ''' </summary>
    ''' <param name="SetupDataSrc">Where to get the data from</param>
    ''' <param name="PlatformIdx">Which platform data</param>
    ''' <remarks>
    ''' This procedure renders the limited subset of information which shows decimals
    ''' but this information is not stored in SetupDataXX modules.
    ''' Decimals are shown or hidden in settings section. 
    ''' Range and sample weight numbers are shown with decimals.
    ''' </remarks>
    Private Sub RenderSetupDataWithDecimals(ByVal SetupDataSrc As SetupData, _
                                            ByVal PlatformIdx As Integer)
        ' m_IsRendering stays True only while the texts below are written.
        m_IsRendering = True

        Dim r As Integer

        ' All range boxes are rewritten, not only those up to RangeUpperBound.
        For r = 0 To m_txbRanges.GetUpperBound(0)
            ' Current range (this one has the settings applied) 
            m_txbRanges(r).Text = CStr(SetupDataSrc.RangeFormattedWithDecimals(PlatformIdx, r))
        Next

        ' Cal sample loads
        Dim i As Integer
        For i = 0 To SetupDataSrc.CalPointCount(PlatformIdx)
            m_txbCalPtSampleLoad(i).Text = SetupDataSrc.CalPointSampleWeightFormattedWithDecimals(PlatformIdx, i)
        Next 'i
        ' Clear remaining fields
        For i = (SetupDataSrc.CalPointCount(PlatformIdx) + 1) To m_txbCalPtSampleLoad.GetUpperBound(0)
            ' Unused sample loads are blanked, whereas unused converter values are set to "0".
            m_txbCalPtSampleLoad(i).Text = ""
        Next

        m_IsRendering = False
    End Sub


    Private Sub RenderSetupData(ByVal SetupDataSrc As SetupData, _
                                ByVal PlatformIdx As Integer, _
                                Optional ByVal _
    HideCalCheckMarks As Boolean = True)
        RenderSetupDataInstrument(SetupDataSrc)
        RenderSetupDataPlatform(SetupDataSrc, PlatformIdx, HideCalCheckMarks)
    End Sub


    ''' <summary>
    ''' Only renders the part of data recieved that is relevant to m_SetupDataEdited
    ''' </summary>
    Private Sub RenderSetupDataEdited(Optional ByVal PlatformIdx As Integer = 0, _
                                      Optional ByVal _
                                      HideCalCheckMarks As Boolean = True)
        ' The platform is selected on the instrument before its edited values are rendered.
        PlatformSelect(PlatformIdx, False)
        RenderSetupData(m_SetupDataEdited, PlatformIdx, HideCalCheckMarks)
        UpdateTouchedValues(True)
    End Sub


    Private Sub RenderLegalForTrade(ByVal SetupDataSrc As SetupData)
        ' Display LFT state
        pbx_Legal.Visible = SetupDataSrc.LegalForTrade
    End Sub


    ''' <summary>
    ''' Show PointCount cal points and hide cal points (PointCount+1)-10
    ''' </summary>
    ''' <param name="PointCount">Number to base calibration points</param>
    Private Sub CalShowPoints(ByVal PointCount As Integer)
        ' Update cal points shown
        Dim i As Integer
        ' The index 0 controls are never shown or hidden here. For a PointCount of 3, points 1 to
        ' 3 are shown and points 4 up to the upper bound are hidden.
        For i = 1 To PointCount
            ' Show cal point PointCount
            m_lblCalPt(i).Visible = True
            m_lblCalPtR(i).Visible = True
            m_txbCalPtSampleLoad(i).Visible = True
            m_txbCalPtConvVal(i).Visible = True
            m_txbCalPtMvVal(i).Visible = True
        Next

        For i = (PointCount + 1) To m_txbCalPtSampleLoad.GetUpperBound(0)
            ' Hide cal point PointCount+1 - 10
            m_lblCalPt(i).Visible = False
            m_lblCalPtR(i).Visible = False
            m_txbCalPtSampleLoad(i).Visible = False
            m_txbCalPtConvVal(i).Visible = False
            m_txbCalPtMvVal(i).Visible = False
        Next
    End Sub


    Private Sub CalPointCount_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cbx_CalPointCount.SelectedIndexChanged
        ' Did we really change something?
        If cbx_CalPointCount.Enabled AndAlso _
           (cbx_CalPointCount.SelectedIndex + 1) <> m_SetupDataEdited.CalPointCount(PlatformSelectedIdx) Then
            ' While calibration runs, the count must stay above the current point. Setting
            ' SelectedIndex here raises this handler again because the combo is still enabled.
            If CalIsInProgress() Then
                'Unknown point count is not allowed
                If CalPointCount() <= m_CalCurrentPoint Then
                    'Restore
                    cbx_CalPointCount.SelectedIndex = m_CalCurrentPoint - 1
                End If
            Else
                CalCheckMarkHideAll()
                CalSampleTextBoxEnableAll()
            End If


            ' Update m_SetupDataEdited
            m_SetupDataEdited.CalPointCount(PlatformSelectedIdx) = cbx_CalPointCount.SelectedIndex + 1
            RenderPlatformCalPoints(m_SetupDataEdited, PlatformSelectedIdx)
            CalShowPoints(CalPointCount)
            UpdateTouchedValues(True)
        End If
    End Sub

    Private Sub ScanChannelStart()
    End Sub

    Private Sub ScanChannelStop()
        m_DoScanRequest = False
        Connection.PeriodicRequestStop()
    End Sub

    ''' <summary>
    ''' Same rules as DisplayUnit_SelectedIndexChanged, except that weight is not refused while
    ''' equalizing. Changes to one should be matched in the other.
    ''' </summary>
    Private Function DisplayUnitIsAllowed(ByVal PlatformIdx As Integer, _
                                          ByVal DisplayUnit As CaToolForm.DisplayUnits) As Boolean

        Select Case DisplayUnit
            Case CaToolForm.DisplayUnits.AdcPoints
                'ADC points always allowed
                Return True
            Case CaToolForm.DisplayUnits.mV
                'mV not allowed for digital cell
                Return m_SetupDataEdited.PlatformType(PlatformIdx) <> SetupData.TypeOfPlatform.Digital
            Case CaToolForm.DisplayUnits.Weight
                'Weight allowed only for calibrated platform
                Return m_SetupDataEdited.PlatformCalibrated(PlatformIdx)
            Case Else
                Return False
        End Select

    End Function


    Private Sub DisplayUnit_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cbx_DisplayUnit.SelectedIndexChanged
        Dim IsWeightSelection As Boolean
        ' Did it really change something
        If cbx_DisplayUnit.Enabled AndAlso cbx_DisplayUnit.SelectedIndex <> m_cbxDisplayUnitSelectedIndex Then

            'Disallow selection of weight and mV according to current platform configuration

            Select Case cbx_DisplayUnit.SelectedIndex
                Case CaToolForm.DisplayUnits.AdcPoints
                    ' Adc points always allowed
                    IsWeightSelection = False
                Case CaToolForm.DisplayUnits.mV

                    ' Disallow mV for digital cell
                    If m_SetupDataEdited.PlatformType(PlatformSelectedIdx) = SetupData.TypeOfPlatform.Digital Then

                        ShowMessageThenRestore("_ErrNoMvDigital", "", True, 3, 3000, True)
                        ' The platform's stored unit is restored. Setting SelectedIndex raises
                        ' this handler again, and the guard above makes it do nothing when that
                        ' index equals m_cbxDisplayUnitSelectedIndex.
                        cbx_DisplayUnit.SelectedIndex = CInt(m_DisplayUnits(PlatformSelectedIdx))

                        Return
                    End If
                    IsWeightSelection = False

                Case CaToolForm.DisplayUnits.Weight

                    ' Disallow weight for non-calibrated cell
                    If Not m_SetupDataEdited.PlatformCalibrated(PlatformSelectedIdx) Then

                        ShowMessageThenRestore("_ErrNoWeightCal", "", True, 3, 3000, True)
                        cbx_DisplayUnit.SelectedIndex = CInt(m_DisplayUnits(PlatformSelectedIdx))

                        Return
                    End If

                    'Disallow weight display in equalization state
                    If m_MyState = CaToolForm.MyState.Equalizing Then

                        ShowMessageThenRestore("_ErrNoWeightEqu", "", True, 3, 3000, True)
                        cbx_DisplayUnit.SelectedIndex = CInt(m_DisplayUnits(PlatformSelectedIdx))

                        Return
                    End If

                    IsWeightSelection = True
            End Select


            ' Any index not matched above, such as -1, leaves IsWeightSelection False and is
            ' handled like a non-weight unit. Weight is read on a single channel, so before
            ' WEIGHT? starts the channel selection is forced to the first entry and locked.
            If IsWeightSelection Then

                ' Start  requesting weights only if needed
                If Not m_IsRequestingWeight Then

                    'Stop current request
                    Connection.PeriodicRequestStop()

                    'A weight can only be displayed on a single channel
                    If cbx_DisplayChannel.SelectedIndex <> 0 Then
                        ' Display only channel 1
                        cbx_DisplayChannel.SelectedIndex = 0
                        ShowMessageThenRestore("_ErrNoSingleChWeight", "", False, -1, 3000, True)
                    End If

                    ' Disallow changing channel
                    ' Also: the active platform channels cannot be changed right now
                    cbx_DisplayChannel.Enabled = False

                    'Restart request
                    Connection.PeriodicRequestStart("WEIGHT?", _
                                                    AddressOf Me.OnRxFilteredDelegate, _
                                                    Nothing, _
                                                    RX_TIMEOUT_MS, _
                                                    False)

                End If
            Else
                ' Stop  requesting weights only if it is being done
                If m_IsRequestingWeight Then

                    ' Halt request
                    Connection.PeriodicRequestStop()

                    ' Allow changing channel
                    cbx_DisplayChannel.Enabled = True

                    'Restart request
                    Connection.PeriodicRequestStart("FILTERED?", _
                                                    AddressOf Me.OnRxFilteredDelegate, _
                                                    Nothing, _
                                                    RX_TIMEOUT_MS, _
                                                    False)

                End If
            End If

            ' The request is restarted only when switching between weight and non-weight. Moving
            ' between ADC points and mV keeps the FILTERED? request running.
            m_IsRequestingWeight = IsWeightSelection
            ' Store this change to restore if user choises '-- Select --'
            m_cbxDisplayUnitSelectedIndex = cbx_DisplayUnit.SelectedIndex

            'Store for individual platform selection
            m_DisplayUnits(PlatformSelectedIdx) = CType(cbx_DisplayUnit.SelectedIndex, _
                                                         DisplayUnits)
        End If
    End Sub

End Class
