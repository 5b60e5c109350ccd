' Partial form logic for a calibration tool: language switching, status-bar messages, indicator
' LEDs, weight display, editing of setup ranges, and the calibration step sequence. Translation
' uses each control's Tag as a key into m_Dictionary. SetLanguage reloads that dictionary from the
' language XML file and then re-texts the combos and controls. All messages go through
' ShowMessage, which shares txb_Message, its saved text and colour, and two timers with the blink
' and restore routines. Device status arrives as a hex word that UpdateWeightStatus decodes into
' m_WeightStatus, which DisplayWeight reads later. Calibration moves through CalSetState, which
' can chain straight into the next state.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO.Ports
Imports Microsoft.VisualBasic
Imports System.Xml.Serialization

Partial Public Class CaToolForm
    Inherits System.Windows.Forms.Form

#Region "Tongue ---------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Walks the control tree recursively and wraps every control tagged "LocalizedCombo" in a
    ''' LocalizedCombo kept in m_LocalizedCombos. The search does not descend into the children of a
    ''' tagged control.
    ''' </summary>
    Private Sub LoadLocalizedCombos(ByVal aControl As Control)
        If (aControl.Tag = "LocalizedCombo") Then
            Dim theCombo As New LocalizedCombo(aControl)
            m_LocalizedCombos.Add(theCombo)
        Else
            ' The loop collection is evaluated once, before the loop reassigns the parameter, so
            ' reusing aControl as the loop variable still visits the original control's children.
            For Each aControl In aControl.Controls
                LoadLocalizedCombos(aControl)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Asks each LocalizedCombo gathered by LoadLocalizedCombos to retranslate itself. SetLanguage
    ''' calls this after the dictionary has been rebuilt.
    ''' </summary>
    Private Sub TranslateAllLocalizedCombos()
        For Each lc As LocalizedCombo In m_LocalizedCombos
            lc.Translate()
        Next
    End Sub

    ''' <summary>
    ''' Any non-empty Tag is treated as a translation key, and the control's Text is overwritten
    ''' with the looked-up text. Untagged controls keep their text, but their children are still
    ''' visited.
    ''' </summary>
    Private Sub TranslateAllControls(ByVal aControl As Control)
        If (aControl.Tag IsNot Nothing) And (aControl.Tag <> String.Empty) Then
            aControl.Text = GetTranslatedText(aControl.Tag)
        End If
        For Each aControl In aControl.Controls
            TranslateAllControls(aControl)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the tag-to-text dictionary from the section whose Code attribute matches
    ''' LanguageCode, then retranslates the whole form. If a tag appears twice, the first message
    ''' wins and a warning is shown. A read error is reported with the section, last tag and value
    ''' read, but translation still runs afterwards with whatever was loaded before the failure. If
    ''' no section matches, the dictionary stays empty after the Clear.
    ''' </summary>
    Private Sub SetLanguage(ByVal LanguageCode As String)
        Dim Tag As String = ""
        Dim Message As String = ""
        Dim lr As XmlLanguageReader = Nothing
        Try
            lr = New XmlLanguageReader(FullPath(LANGUAGES_FILENAME))

            ' Count is used as a Boolean here, so the dictionary is cleared only when it holds at
            ' least one entry.
            If m_Dictionary.Count Then
                m_Dictionary.Clear()
            End If

            If lr.GoToSection("Language", "Code", LanguageCode) Then
                While lr.ReadNextElement("Message")
                    Tag = lr.GetAttribute("Tag")
                    Message = lr.ReadElementString()
                    If m_Dictionary.ContainsKey(Tag) Then
                        MsgBox("Duplicated tag (" & Tag & ") found in language file (section " & LanguageCode & ")", MsgBoxStyle.Exclamation)
                    Else
                        m_Dictionary.Add(Tag, Message)
                    End If
                End While
            End If
        Catch ex As Exception
            ShowMessage(ex.Message & "(Section=" & LanguageCode & ", Tag=" & Tag & ", Value=" & Message & ")", "", True)
        Finally
            ' The reader is closed in Finally so the language file is released even when parsing
            ' throws part-way.
            If lr IsNot Nothing Then
                lr.Close()
            End If
        End Try
        TranslateAllLocalizedCombos()
        TranslateAllControls(Me)
        ' Retranslating the controls resets txb_Message from its Tag, so the stored untranslated
        ' suffix is appended again here.
        MessageAppendTextNotTranslated()
        m_LanguageCode = LanguageCode
    End Sub

    ''' <summary>
    ''' Opens a modal language picker with its own texts translated. If the user confirms a
    ''' different language, the preference is stored and applied. BusyBegin must succeed before
    ''' anything runs, and BusyEnd is called at the end to release it.
    ''' </summary>
    Private Sub Tongue_Click(ByVal sender As Object, ByVal e As EventArgs) Handles but_Tongue.Click
        If BusyBegin(sender.Name) Then
            Dim LanguageForm As New LanguageForm
            LanguageForm.Text = GetTranslatedText(LanguageForm.Text)
            For Each aControl As Control In LanguageForm.Controls
                If aControl.Tag IsNot Nothing Then
                    aControl.Text = GetTranslatedText(aControl.Tag)
                End If
            Next

            ' The combo items are added in m_Languages order, so a selected index maps straight
            ' back to the same m_Languages entry on OK.
            For i As Integer = 0 To m_Languages.Count - 1
                LanguageForm.cbx_Language.Items.Add(m_Languages(i).Name)
                If m_Languages(i).Code = m_Preferences.LanguageCode Then
                    LanguageForm.cbx_Language.SelectedIndex = i
                End If
            Next

            If LanguageForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim NewLanguageCode As String = m_Languages(LanguageForm.cbx_Language.SelectedIndex).Code
                If NewLanguageCode <> m_Preferences.LanguageCode Then
                    m_Preferences.LanguageCode = NewLanguageCode
                    SetLanguage(NewLanguageCode)
                End If
            End If
            ' A form shown with ShowDialog is hidden rather than disposed when it closes, so it is
            ' released explicitly.
            LanguageForm.Dispose()
            BusyEnd()
        End If
    End Sub

    ''' <summary>
    ''' The connection's device address always follows the combo. The preference is saved only while
    ''' the combo is enabled.
    ''' </summary>
    Private Sub InstrumentAddress_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbx_InstrumentAddress.SelectedIndexChanged
        If Connection IsNot Nothing Then
            Connection.DeviceAddress = cbx_InstrumentAddress.Text
        End If
        If cbx_InstrumentAddress.Enabled Then ' seulement si c'est un changement USER.
            m_Preferences.InstrumentAddressSelectedIndex() = cbx_InstrumentAddress.SelectedIndex
            PreferencesSave()
        End If
    End Sub

    ''' <summary>
    ''' Serializes the edited setup to a user-chosen XML file, starting in the application folder.
    ''' Success is reported with the untranslated file name appended; failure shows the exception
    ''' text.
    ''' </summary>
    Private Sub ExportXml_Click(ByVal sender As Object, ByVal e As EventArgs) Handles but_ExportXml.Click
        If BusyBegin(sender.Name) Then
            SaveFileDialog1.InitialDirectory = My.Application.Info.DirectoryPath
            SaveFileDialog1.AddExtension = True
            SaveFileDialog1.DefaultExt = "xml"
            SaveFileDialog1.Filter = "File xml (*.xml)|*.xml"
            SaveFileDialog1.FileName = "*.xml"
            If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
                Try
                    m_SetupDataEdited.Serialize(SaveFileDialog1.FileName)
                    ShowMessage("_ExportXmlOk", SaveFileDialog1.FileName)
                Catch ex As Exception
                    ShowMessage(ex.Message)
                End Try
            End If
            BusyEnd()
        End If
    End Sub

    ''' <summary>
    ''' Runs before the save dialog accepts a name. It rejects the application's own configuration,
    ''' language, preference and last-config file names, comparing only the part after the last
    ''' backslash.
    ''' </summary>
    Private Sub SaveFileDialog1_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk
        Dim FileName As String = GetShortFileName(SaveFileDialog1.FileName)
        If (FileName = GLOBALCONFIG_FILENAME) Or _
           (FileName = LANGUAGES_FILENAME) Or _
           (FileName = PREFERENCES_FILENAME) Or _
           (FileName = LASTCONFIG_FILENAME) _
            Then
            SaveFileDialog1.FileName = "*.xml"
            MsgBox(GetTranslatedText("_ChooseDifferentFileName"))
            ' Cancelling the event keeps the save dialog open so the user can enter another name.
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Loads an edited setup from XML, renders it for index 0, and re-enables the editable
    ''' controls. When nothing has been received from a device yet, the imported data is also copied
    ''' into m_SetupDataReceived.
    ''' </summary>
    Private Sub ImportXml_Click(ByVal sender As Object, ByVal e As EventArgs) Handles but_ImportXml.Click
        If BusyBegin(sender.Name) Then
            OpenFileDialog1.InitialDirectory = My.Application.Info.DirectoryPath
            OpenFileDialog1.FileName = "*.xml"
            OpenFileDialog1.DefaultExt = "xml"
            OpenFileDialog1.Filter = "File xml (*.xml)|*.xml"
            If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
                If m_SetupDataEdited.Deserialize(OpenFileDialog1.FileName) Then
                    If m_SetupDataReceived.IsEmpty Then ' First time loaded
                        m_SetupDataEdited.CopyTo(m_SetupDataReceived)
                    End If
                    RenderSetupDataEdited(0, True)
                    EnableEditableControls(True) ' enable the control (that where disabled at closing, see below).
                    ShowMessage("_ImportXmlOk", OpenFileDialog1.FileName)
                Else
                    ShowMessage("_ErrLoad", "", True)
                End If
            End If
            BusyEnd()
        End If
    End Sub

#End Region

#Region "Messages ------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Keeps the current message text and colour in fields so MessageRestore can bring them back
    ''' later. It then empties the box.
    ''' </summary>
    Private Sub MessageSaveAndClear()
        m_MessageSaved = txb_Message.Text
        m_MessageSavedTextColor = txb_Message.ForeColor
        txb_Message.Clear()
    End Sub

    Private Sub MessageRestore()
        txb_Message.Text = m_MessageSaved
        txb_Message.ForeColor = m_MessageSavedTextColor
    End Sub

    ''' <summary>
    ''' The suffix is stored in a field and re-appended on each later call, so a retranslated
    ''' message keeps its untranslated tail. ShowMessage passes an empty string by default, which
    ''' clears any earlier suffix.
    ''' </summary>
    Protected Sub MessageAppendTextNotTranslated(Optional ByVal NewTextToAppend As String = Nothing)
        ' On utilise cette proc pour gérer un texte a ajouter qui n'a pas été traduit.
        ' A appeler avec un NewTextToAppend = vbCrLf & texte_à_ajouter, une fois avant message puis encore apres les messages, avec NewTextToAppend=Nothing.
        If NewTextToAppend IsNot Nothing Then
            m_MessageAppendedTextNotTranslated = NewTextToAppend
        End If
        If m_MessageAppendedTextNotTranslated <> String.Empty Then
            txb_Message.Text += m_MessageAppendedTextNotTranslated
        End If
    End Sub

    ''' <summary>
    ''' A Message starting with "_" is a translation key. It is stored in the Tag so
    ''' TranslateAllControls can retranslate it after a language change. Any other text is shown as
    ''' given and the Tag is cleared. The message is always made visible, and any running blink or
    ''' restore timer is stopped first.
    ''' </summary>
    Public Sub ShowMessage(ByVal Message As String, Optional ByVal AppendText As String = "", Optional ByVal RedHighLight As Boolean = False, Optional ByVal BlinkCount As Integer = -1)
        ' BlinkCount=-1 : pas de clignotement
        ' BlinkCount=0  : clignotement permanent
        ' BlinkCount>0  : nombre de clignotement 
        tmr_MsgBlink.Enabled = False
        ' Stopping the restore timer here means a plain ShowMessage cancels a pending restore
        ' started by ShowMessageThenRestore.
        tmr_MsgRestore.Enabled = False
        If Message.StartsWith("_") Then
            txb_Message.Tag = Message
            txb_Message.Text = GetTranslatedText(Message)
        Else
            txb_Message.Tag = ""
            txb_Message.Text = Message
        End If
        txb_Message.Visible = True
        MessageAppendTextNotTranslated(AppendText)

        If RedHighLight Then
            txb_Message.ForeColor = Color.DarkRed
        Else
            txb_Message.ForeColor = SystemColors.ControlText
        End If
        tmr_MsgBlink.Enabled = False
        ' For example, BlinkCount 2 shows the text for TIME_MSG_SHOWN, hides it, shows it again
        ' and counts down to 1, then repeats until the count reaches 0 and the text stays visible.
        If BlinkCount <> -1 Then
            m_MsgBlinkCount = BlinkCount
            tmr_MsgBlink.Interval = TIME_MSG_SHOWN
            tmr_MsgBlink.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Shows a message for TimeMs milliseconds using tmr_MsgRestore; the default is 3000 ms.
    ''' </summary>
    Public Sub ShowMessageThenRestore( _
        ByVal Message As String, _
        Optional ByVal AppendText As String = "", _
        Optional ByVal RedHighLight As Boolean = False, _
        Optional ByVal BlinkCount As Integer = -1, _
        Optional ByVal TimeMs As Integer = 3000, _
        Optional ByVal SaveFirst As Boolean = True _
    )
        ' The current message is saved only when no restore is pending. Otherwise two calls in a
        ' row would save the first temporary message instead of the original one.
        If Not tmr_MsgRestore.Enabled Then
            If SaveFirst Then
                MessageSaveAndClear()
            End If
        End If
        ShowMessage(Message, AppendText, RedHighLight, BlinkCount)
        ' The timer is disabled and re-enabled so a new Interval restarts the countdown from zero.
        tmr_MsgRestore.Enabled = False
        tmr_MsgRestore.Interval = TimeMs
        tmr_MsgRestore.Enabled = True
    End Sub

    ''' <summary>
    ''' Alternates between hidden and shown phases with their own intervals. The count is lowered
    ''' only when the text is shown again, so a count of 0 at start is never decremented and the
    ''' text blinks until ShowMessage is called again.
    ''' </summary>
    Private Sub MsgBlink_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr_MsgBlink.Tick
        tmr_MsgBlink.Enabled = False
        If txb_Message.Visible Then
            txb_Message.Visible = False
            tmr_MsgBlink.Interval = TIME_MSG_HIDDEN
        Else
            txb_Message.Visible = True
            If m_MsgBlinkCount > 0 Then
                m_MsgBlinkCount -= 1
                If m_MsgBlinkCount = 0 Then
                    ' The timer was disabled at the top of the handler, so leaving here ends the
                    ' blinking with the text visible.
                    Exit Sub ' Stop
                End If
            End If
            tmr_MsgBlink.Interval = TIME_MSG_SHOWN
        End If
        tmr_MsgBlink.Enabled = True
    End Sub

#End Region

#Region "Led -----------------------------------------------------------------------------------------------------"

    Private Sub SetLedOff()
        ' Refresh repaints the picture box immediately instead of waiting for the next paint
        ' message, so the LED changes even during a blocking operation.
        pcb_Led.Image = My.Resources.LedOff
        pcb_Led.Refresh()
    End Sub

    Private Sub SetLedOrange()
        pcb_Led.Image = My.Resources.LedOrange
        pcb_Led.Refresh()
    End Sub

    Private Sub SetLedRed()
        pcb_Led.Image = My.Resources.LedRed
        pcb_Led.Refresh()
    End Sub

    Private Sub SetLedGreen()
        pcb_Led.Image = My.Resources.LedGreen
        pcb_Led.Refresh()
    End Sub

#End Region

#Region "Buttons code--------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Marks a command button green or salmon while it waits for a response, and enables it.
    ''' ButtonRestoreColorAndDisable undoes both.
    ''' </summary>
    Private Sub ButtonSetColorCode(ByVal theButton As Button, ByVal IsGreen As Boolean)
        ' When a command button is clicked, we get it color coded while waiting for IHM response.
        If IsGreen Then
            theButton.BackColor = Color.LightGreen
        Else
            theButton.BackColor = Color.LightSalmon
        End If
        theButton.Enabled = True
    End Sub

    Private Sub ButtonRestoreColorAndDisable(ByVal theButton As Button)
        theButton.BackColor = SystemColors.ButtonFace
        theButton.Enabled = False
    End Sub

#End Region

#Region "Company logo --------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Returns the configured web URL. A translated suffix is added only when the URL equals the
    ''' WWW_RALVEREX constant, so the link can point to a language-specific page.
    ''' </summary>
    Private Function CompanyLogo_GetForCurrentLanguage() As String
        Dim Suffix As String
        If m_Config.Options.WebURL = WWW_RALVEREX Then
            Suffix = GetTranslatedText("_UrlSuffix")
        Else
            Suffix = ""
        End If
        Return m_Config.Options.WebURL & Suffix
    End Function

    ''' <summary>
    ''' The tooltip is created on first hover. It is reset only when its text differs from the
    ''' current URL, for example after a language change altered the suffix.
    ''' </summary>
    Private Sub CompanyLogo_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles pcb_CompanyLogo.MouseEnter
        If IsNothing(m_CompanyLogoToolTip) Then
            m_CompanyLogoToolTip = New ToolTip
        End If

        Dim s As String = m_CompanyLogoToolTip.GetToolTip(pcb_CompanyLogo)

        If s <> CompanyLogo_GetForCurrentLanguage() Then
            m_CompanyLogoToolTip.RemoveAll()
            m_CompanyLogoToolTip.SetToolTip(sender, CompanyLogo_GetForCurrentLanguage())
        End If

    End Sub

    Private Sub CompanyLogo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pcb_CompanyLogo.Click
        ' Process.Start on a URL opens it with the system's default handler.
        System.Diagnostics.Process.Start(CompanyLogo_GetForCurrentLanguage())
    End Sub

#End Region

#Region "Utilities -----------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Treats ValueAsText as an integer count of the smallest unit and scales it by the platform's
    ''' decimal count. For example, DecimalCount 2 gives factor 100 and format "#######0.00", so
    ''' "12345" becomes "123.45". Text that is not an integer becomes 0 and gives "0.00".
    ''' </summary>
    Private Function FormatWithDecimals(ByVal ValueAsText As String)
        ' Return a formatted string with correct digit according to DecimalCount of the Platform.
        Dim DecimalCount As Integer = m_SetupDataEdited.DecimalCount(PlatformSelectedIdx, False)
        Dim factor As Integer = Power10(DecimalCount)
        Dim Format As String = "#######0"
        If DecimalCount > 0 Then
            Format += "."
            For i As Integer = 1 To DecimalCount
                Format += "0"
            Next
        End If
        Dim OutValue As Object = Strings.Format(Text2Int(ValueAsText) / factor, Format)
        Return OutValue
    End Function

    ''' <summary>
    ''' Returns the text after the last backslash, for example "C:\dir\setup.xml" gives "setup.xml".
    ''' With no backslash, LastIndexOf gives -1, so the whole string is returned.
    ''' </summary>
    Private Function GetShortFileName(ByVal FileName As String)
        Return FileName.Substring(FileName.LastIndexOf("\") + 1)
    End Function

    ''' <summary>
    ''' Linear search by name through the combos gathered by LoadLocalizedCombos. Returns Nothing
    ''' when no combo matches.
    ''' </summary>
    Private Function GetLocalizedComboFromName(aName As String) As LocalizedCombo

        For Each aCombo As LocalizedCombo In m_LocalizedCombos
            If aCombo.Name = aName Then
                Return aCombo
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns 0 for any text CInt cannot convert, such as an empty string, so callers can't tell a
    ''' real 0 from a failed conversion.
    ''' </summary>
    Private Function Text2Int(ByVal Text As String) As Integer
        Try
            Dim OutValue As Integer = CInt(Text)
            OutValue.ToString()
            Return OutValue
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Integer power of ten by repeated multiplication: 3 starts at 10 and loops twice to give
    ''' 1000, and 0 gives 1. Negative powers give 0.
    ''' </summary>
    Private Function Power10(ByVal Power As Integer) As Integer
        If Power < 0 Then
            Return 0
        ElseIf Power = 0 Then
            Return 1
        Else
            Dim OutValue As Integer = 10
            While Power > 1
                OutValue *= 10
                Power -= 1
            End While
            Return OutValue
        End If
    End Function

#End Region

#Region "Weight display and status --------------------------------------------------------------------------------"

    ''' <summary>
    ''' Lime green marks a stable reading and dark orange an unstable one, applied to the main
    ''' display's text colour.
    ''' </summary>
    Private Sub ShowWeightStability(ByVal IsStable As Boolean)
        If IsStable Then
            txb_Display.ForeColor = Color.LimeGreen
        Else
            txb_Display.ForeColor = Color.DarkOrange
        End If
    End Sub

    ''' <summary>
    ''' Right-aligns the weight in 8 characters. Bit value 8 of m_WeightStatus flags a channel
    ''' error. When that bit is clear, the error channel is reset and the labels hidden, and the
    ''' colour shows stability except while equalizing or calibrating. When it is set, bits 4 to 7
    ''' plus one give the channel: for status 0x18 the channel is 1 + 1 = 2.
    ''' </summary>
    Private Sub DisplayWeight(ByVal Weight As String, ByVal IsStable As Boolean)
        ' Display weight
        txb_Display.Text = Weight.PadLeft(8, " ")

        ' Display error if any
        Try
            If (m_WeightStatus And 8UL) = 0 Then
                m_ErrorChannel = 0
                lbl_ChannelNo.Visible = False
                lbl_ErrorChannelNo.Visible = False
                If (m_MyState <> MyState.Equalizing) And (m_MyState <> MyState.Calibrating) Then
                    ShowWeightStability(IsStable)
                End If
            Else
                m_ErrorChannel = ((m_WeightStatus >> 4) And &HF) + 1
            End If
        Catch ex As Exception
            ShowMessage(ex.Message, "", True, MSG_BLINK_NTIMES)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a hex status string, for example "708" gives 0x708: calibrated (256), motion (512),
    ''' zero (1024) and channel error (8), with no overload (4). A string that is not valid hex
    ''' throws, and it is not caught here.
    ''' </summary>
    Protected Sub UpdateWeightStatus(ByVal WeightStatusString As String)
        m_WeightStatus = Convert.ToUInt32(WeightStatusString, 16)

        ' For first time calibrated
        Dim IsCalibrated As Boolean = ((m_WeightStatus And 256UL) <> 0)
        Dim FirstScanCalibrated As Boolean = False
        ' The first copy records the calibrated flag only once per platform, on the first status
        ' after its info becomes invalid. That first scan alone drives the display-unit switch
        ' below.
        If Not m_SetupDataReceivedFirst.IsCalibratedInfoValid(PlatformSelectedIdx) Then
            m_SetupDataReceivedFirst.PlatformCalibrated(PlatformSelectedIdx) = IsCalibrated
            FirstScanCalibrated = IsCalibrated
        End If

        ' For all
        m_SetupDataReceived.PlatformCalibrated(PlatformSelectedIdx) = IsCalibrated
        m_SetupDataEdited.PlatformCalibrated(PlatformSelectedIdx) = IsCalibrated ' Nécessaire notamment apres devalidation de l'etalonnage et non sauvegarde, pour pouvoir deselectionner.

        ' For first time calibrated AND displayed AFTER first change on decimal format
        If FirstScanCalibrated Then
            cbx_DisplayUnit.SelectedIndex = 2
        End If

        ' Be sure that Zero command is disabled if unit is not calibrated.
        but_CalNewZero.Enabled = IsCalibrated

        ' Calibration indicator
        If IsCalibrated Then
            pcb_LedCalibrated.Image = My.Resources.LedGreen
        Else
            pcb_LedCalibrated.Image = My.Resources.LedOff
        End If

        ' Motion indicator
        If ((m_WeightStatus And 512UL) <> 0) Then
            pcb_LedMotion.Image = My.Resources.LedRed
        Else
            pcb_LedMotion.Image = My.Resources.LedOff
        End If

        ' Zero indicator
        If (((m_WeightStatus And 1024UL) <> 0) AndAlso (m_MyState <> MyState.Calibrating)) Then ' During Calibration the zero check box shall be disabled.
            pcb_LedZero.Image = My.Resources.LedGreen
        Else
            pcb_LedZero.Image = My.Resources.LedOff
        End If

        ' Overload indicator
        If ((m_WeightStatus And 4UL) <> 0) Then
            pcb_LedOverload.Image = My.Resources.LedRed
        Else
            pcb_LedOverload.Image = My.Resources.LedOff
        End If

        ' Channel error indicator
        If ((m_WeightStatus And 8UL) <> 0) Then
            pcb_LedError.Image = My.Resources.LedRed
        Else
            pcb_LedError.Image = My.Resources.LedOff
        End If
    End Sub

#End Region

#Region "Channels ------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Clears the stability state of every channel in m_Channels.
    ''' </summary>
    Private Sub ResetStabilityAllChannels()
        For Each aChannel As CChannel In m_Channels
            aChannel.ResetStability()
        Next
    End Sub

#End Region

#Region "Resize --------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Undoes any resize by putting the client area back to m_ClientSize, so the form keeps a fixed
    ''' size.
    ''' </summary>
    Private Sub CaToolForm_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        If ClientSize <> m_ClientSize Then
            ClientSize = m_ClientSize
        End If
    End Sub

#End Region

#Region "Setup ----------------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' CInt accepts any numeric text and rounds it, so "12.6" passes as 13. Empty or non-numeric
    ''' text shows the translated invalid-value message and selects the box's text for correction.
    ''' </summary>
    Protected Function VerifyTxbContainsInt(ByRef aTextBox As System.Windows.Forms.TextBox) As Boolean
        Try
            Dim IntValue As Integer = CInt(aTextBox.Text)
            Return True ' If is an Integer it is OK
        Catch ex As Exception
            ShowMessage("_InvalidValue")
            aTextBox.Focus()
            aTextBox.SelectAll()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks from the last range down to the second that each range and each division is at least
    ''' the one before it; equal values pass. For example, ranges 100 then 50 fail at i = 1, and
    ''' focus goes to that range's box. The failure is logged rather than shown, since the message
    ''' is not translated.
    ''' </summary>
    Protected Function RangeIsSequenceOk() As Boolean
        For i = m_SetupDataEdited.RangeCount(PlatformSelectedIdx) - 1 To 1 Step -1
            If m_SetupDataEdited.Range(PlatformSelectedIdx, i) < m_SetupDataEdited.Range(PlatformSelectedIdx, i - 1) Then
                m_txbRanges(i).Focus()
                m_txbRanges(i).SelectAll()
                ' Le message n'est pas traduit mais on ne veut pas empecher à cause d'une erreur aleatoire !
                ErrorManager.ReportMessage("RangeIsSequeceOk() aborted due to range inconsistency")
                Return False
            End If
            If m_SetupDataEdited.Div(PlatformSelectedIdx, i) < m_SetupDataEdited.Div(PlatformSelectedIdx, i - 1) Then
                m_cbxDiv(i).Focus()
                ' Le message n'est pas traduit mais on ne veut pas empecher à cause d'une erreur aleatoire !
                ErrorManager.ReportMessage("RangeIsSequeceOk() aborted due to div inconsistency")
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Acts only on a real change while the combo is enabled. Turning multirange on forces at least
    ''' two ranges. Turning it off sets one range before disabling, so that
    ''' RangeCount_SelectedIndexChanged still runs while enabled and stores a count of 1.
    ''' </summary>
    Private Sub MultiRange_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbx_MultiRange.SelectedIndexChanged
        If (cbx_MultiRange.Enabled) AndAlso _
        (cbx_MultiRange.SelectedIndex <> m_SetupDataEdited.Multirange(PlatformSelectedIdx)) Then
            m_SetupDataEdited.Multirange(PlatformSelectedIdx) = cbx_MultiRange.SelectedIndex
            If m_SetupDataEdited.Multirange(PlatformSelectedIdx) <> "0" Then
                cbx_RangeCount.Enabled = True
                If cbx_RangeCount.SelectedIndex = 0 Then
                    cbx_RangeCount.SelectedIndex = 1
                End If
            Else
                cbx_RangeCount.SelectedIndex = 0
                cbx_RangeCount.Enabled = False
            End If
            UpdateTouchedValues(True) ' To show control in red
        End If
    End Sub

    ''' <summary>
    ''' Records that the user opened the range-count list. Nothing here reads this flag.
    ''' </summary>
    Private Sub RangeCount_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbx_RangeCount.DropDown
        m_RangeCountIsManualChange = True
    End Sub

    ''' <summary>
    ''' Stores the range count as index plus one. Choosing one range while multirange is on switches
    ''' multirange off, which runs MultiRange_SelectedIndexChanged in turn.
    ''' </summary>
    Private Sub RangeCount_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbx_RangeCount.SelectedIndexChanged
        Dim i As Integer
        If cbx_RangeCount.Enabled Then
            m_SetupDataEdited.RangeCount(PlatformSelectedIdx) = cbx_RangeCount.SelectedIndex + 1
            If (m_SetupDataEdited.RangeCount(PlatformSelectedIdx) = 1) AndAlso _
                    (cbx_MultiRange.SelectedIndex <> "0") Then
                cbx_MultiRange.SelectedIndex = "0"
            End If

            ' Range 1 allways enabled if multirange <> "none"
            m_lblRanges(0).Enabled = True
            m_txbRanges(0).Enabled = True
            m_cbxDiv(0).Enabled = True

            UpdateTouchedValues(True) ' To show control in red
        End If

        ' Enable or disable ranges items
        For i = 1 To m_SetupDataEdited.RangeUpperBound(PlatformSelectedIdx)
            m_lblRanges(i).Enabled = True
            m_txbRanges(i).Enabled = True
            m_cbxDiv(i).Enabled = True
            If m_SetupDataEdited.Div(PlatformSelectedIdx, i) <= _
               m_SetupDataEdited.Div(PlatformSelectedIdx, i - 1) Then
                m_cbxDiv(i).SelectedIndex = m_cbxDiv(i - 1).SelectedIndex + 1
            End If
        Next

        ' Disables the unused slots up to index 2. A count of 2 disables only slot 2, a count of 1
        ' disables slots 1 and 2, and a count of 3 leaves the loop empty.
        For i = m_SetupDataEdited.RangeCount(PlatformSelectedIdx) To 2
            m_lblRanges(i).Enabled = False
            m_txbRanges(i).Enabled = False
            m_cbxDiv(i).Enabled = False
        Next
    End Sub

    '  Used for SETUPCONFIG only : All the next procs
    Private Sub WeightUnit_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbx_WeightUnit.SelectedIndexChanged
        ' PlatformSelectedIdx -1 means no platform is selected, so the edit is ignored instead of
        ' indexing with -1.
        If cbx_WeightUnit.Enabled AndAlso PlatformSelectedIdx <> -1 Then
            m_SetupDataEdited.WeightUnit(PlatformSelectedIdx) = cbx_WeightUnit.SelectedIndex
            UpdateTouchedValues(True)
        End If
    End Sub

    Private Sub DigitalCellBrand_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles cbx_DigitalCellBrand.SelectedIndexChanged
        If cbx_DigitalCellBrand.Enabled Then
            ' Maps the combo position to a brand value id through the configuration list chosen by
            ' m_DigitalCellListIndex.
            m_SetupDataEdited.DigitalCellBrandValueId = m_Config.DigitalCellBrandValueIdFromIndex(m_DigitalCellListIndex, cbx_DigitalCellBrand.SelectedIndex)
            UpdateTouchedValues(True)
        End If
    End Sub

    Private Sub DecimalDigits_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbx_DecimalDigits.SelectedIndexChanged
        ' Changes made while rendering or at startup are programmatic fills, so they are not
        ' recorded as user edits.
        If cbx_DecimalDigits.Enabled AndAlso _
            Not m_IsRendering AndAlso _
            m_MyState <> MyState.Startup AndAlso _
            PlatformSelectedIdx <> -1 _
            Then
            m_SetupDataEdited.DecimalCount(PlatformSelectedIdx, True) = cbx_DecimalDigits.SelectedIndex
            UpdateTouchedValues(True)
            ' The values are shown again at once with the new number of decimals.
            RenderSetupDataWithDecimals(m_SetupDataEdited, PlatformSelectedIdx)
        End If
    End Sub

#End Region

#Region "Error display -------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' The code "00" means no error. Any other code shows its configured description with the raw
    ''' code appended, in red and blinking.
    ''' </summary>
    Protected Sub ShowError()
        Dim ErrorCode As String = Connection.LastErrorCode
        If ErrorCode <> "00" Then
            ShowMessage(m_Config.GetErrorCodeDescription(ErrorCode), " (" & ErrorCode & ")", True, MSG_BLINK_NTIMES)
        End If
    End Sub

#End Region

#Region "---------------- Calibration --------------------------"

    ''' <summary>
    ''' A stable channel passes without asking. Otherwise the user must confirm, and DefaultButton2
    ''' makes No the default, so pressing Enter does not accept an unstable capture.
    ''' </summary>
    Private Function ConfirmIfUnstable(ByVal ChannelNo As Integer) As Boolean
        If (m_Channels(ChannelNo).IsStable) Then
            Return True
        Else
            Return (MsgBox(GetTranslatedText("_ConfirmUnstableCapture"), MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, GetTranslatedText("_Unstable")) = MsgBoxResult.Yes)
        End If
    End Function

    Protected Sub CalOnLoad()
        ' The new-zero button takes the abort button's place on the form before the tool starts in
        ' the Init state.
        but_CalNewZero.Location = but_CalAbort.Location
        CalSetState(CalState.Init)
    End Sub

    ''' <summary>
    ''' m_CalState is set before the Select, so chained calls leave the last state set. Started ends
    ''' as ZeroToDo, Aborted as Init, and Failed as Completed.
    ''' </summary>
    Protected Sub CalSetState(ByVal NewState As CalState)

        m_CalState = NewState

        Select Case NewState
            Case CalState.Init
                but_CalBack.Hide()
                but_CalAbort.Visible = False
                but_CalBack.Visible = False

                but_CalAbort.Enabled = False
                but_CalZero.Visible = False
                but_CalCapture.Visible = False
                m_CalArrow.Show(False, False)
                CalCheckMarkHideAll()

                but_CalStart.Visible = True
                CalSampleTextBoxEnableAll()
                txb_CalZoneG.Enabled = True
                Cursor = Cursors.Default
            Case CalState.Started
                ' The application state changes first so that a connected channel is reset to 0
                ' before the calibration display is set up.
                AppSetState(MyState.Calibrating) ' Before all for Reset a connected channel to 0
                CalCheckMarkHideAll()
                CalEmptyAdcValueAll()
                m_CalCurrentPoint = 0
                m_CalLockUpdateAdcPoints = False
                ' The arrow is placed just to the right of the first sample-point box, matching
                ' m_CalCurrentPoint 0.
                lbl_ArrowCalPt.Top = txb_SampleCalPt0.Top
                lbl_ArrowCalPt.Left = txb_SampleCalPt0.Left + txb_SampleCalPt0.Size.Width + 1
                m_CalArrow.ShakeStart()

                but_CalStart.Hide()
                but_CalCapture.Hide()
                CalSampleTextBoxEnableAll()
                but_CalBack.Show()
                but_CalAbort.Show()
                but_CalAbort.Enabled = True
                txb_CalZoneG.Enabled = False

                ' Started is transient: it moves straight on to zero capture.
                CalSetState(CalState.ZeroToDo)

            Case CalState.ZeroToDo
                but_CalBack.Enabled = False
                but_CalCapture.Hide()
                but_CalZero.Show()
                but_CalZero.Focus()
                ShowMessage("_CalZeroMsg")

            Case CalState.ZeroDone
                but_CalZero.Hide()
                but_CalCapture.Show()

                ShowMessage("_CalPointMsg")

            Case CalState.Aborted
                AppSetState(MyState._CalibratingEnd)
                CalSetState(CalState.Init)

            Case CalState.Failed
                ShowMessageThenRestore("_CalFailedMsgBoxText", "", True)
                CalSetState(CalState.Completed)

            Case CalState.Completed
                m_CalArrow.Show(False, False)
                but_CalAbort.Hide()
                but_CalBack.Hide()
                but_CalZero.Hide()
                but_CalCapture.Hide()
                but_CalStart.Visible = True
                txb_CalZoneG.Enabled = True
                CalSampleTextBoxEnableAll()
                Cursor = Cursors.Default
                AppSetState(CaToolForm.MyState._CalibratingEnd)

            ' Channels changes no controls; only m_CalState is updated.
            Case CalState.Channels
        End Select
    End Sub

    ''' <summary>
    ''' The capture button is visible only from ZeroDone until another state hides it, so this
    ''' returns False while the zero is still pending.
    ''' </summary>
    Private Function CalIsInProgress() As Boolean
        Return but_CalCapture.Visible
    End Function

    ''' <summary>
    ''' The point count is the selected index plus one, so an empty selection (-1) gives 0.
    ''' </summary>
    Protected Function CalPointCount() As Integer
        Return cbx_CalPointCount.SelectedIndex + 1
    End Function

#End Region

End Class
