' Settings dialog for a weighing console instance: on load it reads a hot-key configuration XML
' and a serial port XML, both chosen by instance number, localizes every caption through the
' shared dictionary, and copies the stored values into check boxes, radio buttons, the key list,
' the language combo and the interval text box. On OK it rebuilds the configuration from the
' controls, checks the send interval, writes it back to the same file and records whether it
' differs from a second copy loaded at start. The nested Keyboard collection supplies the
' selectable key names and codes and is rebuilt in the same order wherever it is used, so list
' positions match collection positions. EDIT shows the form modally and returns the modified flag,
' and Language returns the combo text captured on OK.
Imports System.ComponentModel
Imports Dallaza.Dictionary
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text.RegularExpressions

Public Class FConfig
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Set only by cmdOk_Click, so it keeps its default False when the dialog is cancelled; EDIT
    ''' returns it.
    ''' </summary>
    Public HotKeysModified As Boolean

    ''' <summary>
    ''' SerialConf receives the edits, while OldHotKeyConf is read from the same file and left
    ''' untouched as the baseline compared on OK.
    ''' </summary>
    Dim SerialConf As HotKeyConfig
    Dim OldHotKeyConf As HotKeyConfig
    Dim mDictionary As Dictionary
    Dim mLanguage As String
    ''' <summary>
    ''' Alibi field selection, changed only through the FAlibiFields dialog and written into
    ''' SerialConf on OK.
    ''' </summary>
    Dim mFields As String
    Private mAppName As String
    ''' <summary>
    ''' Zero selects the plain file names; instance n above zero uses suffix n+1, so instance 1
    ''' reads HotKeyConfig2.xml and Port2.xml.
    ''' </summary>
    Private mInstance As Integer = 0

    ''' <summary>
    ''' Default captions passed to GetText together with their dictionary keys.
    ''' </summary>
    Private Const DTXT_WC_MODIFIERS As String = "Control Key"
    Private Const DTXT_WC_TERMINATOR As String = "Terminator"
    Private Const DTXT_WC_SENDUM As String = "Send unit of measure"
    Private Const DTXT_WC_CONFIG As String = "Config..."
    Private Const DTXT_WC_OK As String = "Ok"
    Private Const DTXT_WC_CANCEL As String = "Cancel"
    Private Const DTXT_WC_ALIBIPID As String = "Alibi Memory PID"
    Private Const DTXT_WC_COM_PARAM As String = "Serial parameter:"
    Private Const DTXT_WC_START_ICONIZED As String = "Start iconized"
    Private Const DTXT_WC_LANGUAGE As String = "Language"
    Private Const DTXT_WC_ALIBIFLDS As String = "Fields"
    Private Const DTXT_WC_CLEARHK As String = "Clear"
    Private Const DTXT_WC_STABLE As String = "Send stable weights only"
    Private Const DTXT_WC_INTERVAL_TIME As String = "Send time (s)"
    Private Const DTXT_WC_SMALL_INTERVAL As String = "Send time time too small, insert a value no lower than 1 s."
    Private Const DTXT_WC_SENDDIRECT As String = "Send direct"
    Private Const DTXT_WC_SHIFTDIGITS As String = "Shift + Digit"

    Public Sub New(ByVal name As String, Optional instance As Integer = 0)
        MyBase.New()

        'This call is required by the Win Form Designer.
        InitializeComponent()
        mAppName = name
        mInstance = instance

        'Add any initialization after the InitializeComponent() call

    End Sub


#Region " keyboard data class "

    ''' <summary>
    ''' Pairs a display name with a Keys code for the hot-key list.
    ''' </summary>
    Friend Class KeybCode

        Private m_KeyName As String
        Private m_KeyCode As Integer

        Public Sub New(ByVal KeyName As String, ByVal KeyCode As Integer)
            m_KeyName = KeyName
            m_KeyCode = KeyCode
        End Sub

        Public Property Name() As String
            Get
                Return m_KeyName
            End Get
            Set(ByVal Value As String)
                m_KeyName = Value
            End Set
        End Property

        Public Property Code() As Integer
            Get
                Return m_KeyCode
            End Get
            Set(ByVal Value As Integer)
                m_KeyCode = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Fixed list of selectable hot keys: A to Z, F1 to F12, then numeric-pad divide and multiply,
    ''' 40 entries in that order.
    ''' </summary>
    Friend Class Keyboard
        Inherits CollectionBase

        Private m_Keyboard As KeybCode

        Public Sub Add(ByVal name As String, ByVal code As Integer)
            Dim key As New KeybCode(name, code)
            Me.InnerList.Add(key)
        End Sub


        ' Define a Default Property to allow Array-like access to the collection.
        Default Public Property Item(ByVal Index As Integer) As KeybCode
            Get
                Return Me.InnerList.Item(Index)
            End Get
            Set(ByVal Value As KeybCode)
                Me.InnerList.Item(Index) = Value
            End Set
        End Property

#Region "New }"
        Public Sub New()
            Dim ok As Keys
            ' Stepping through the enum relies on A to Z (and F1 to F12) having consecutive
            ' values; each name comes from the enum's ToString.
            For ok = Keys.A To Keys.Z
                Add(ok.ToString, CInt(ok))
            Next ok
            For ok = Keys.F1 To Keys.F12
                Add(ok.ToString, CInt(ok))
            Next
            ' These two get readable names instead of the enum names "Divide" and "Multiply".
            Add("Num key /", CInt(Keys.Divide))
            Add("Num key *", CInt(Keys.Multiply))

        End Sub
#End Region

    End Class
#End Region

    Private Sub FConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Me.mAppName & " - Config"

        ' Shared dictionary from FConsole; also used later for the error message on OK.
        mDictionary = FConsole.Dict

        grpModifiers.Text = mDictionary.GetText("TXT_WC_MODIFIERS", DTXT_WC_MODIFIERS)
        grpFooter.Text = mDictionary.GetText("TXT_WC_TERMINATOR", DTXT_WC_TERMINATOR)
        chkUM.Text = mDictionary.GetText("TXT_WC_SENDUM", DTXT_WC_SENDUM)
        chkPID.Text = mDictionary.GetText("TXT_WC_ALIBIPID", DTXT_WC_ALIBIPID)
        btnConfig.Text = mDictionary.GetText("TXT_WC_CONFIG", DTXT_WC_CONFIG)
        cmdOk.Text = mDictionary.GetText("TXT_WC_OK", DTXT_WC_OK)
        cmdCancel.Text = mDictionary.GetText("TXT_WC_CANCEL", DTXT_WC_CANCEL)
        lblSerialPort.Text = mDictionary.GetText("TXT_WC_COM_PARAM", DTXT_WC_COM_PARAM)
        chkStartMode.Text = mDictionary.GetText("TXT_WC_START_ICONIZED", DTXT_WC_START_ICONIZED)
        lblLanguage.Text = mDictionary.GetText("TXT_WC_LANGUAGE", DTXT_WC_LANGUAGE)
        btnFields.Text = mDictionary.GetText("TXT_WC_ALIBIFLDS", DTXT_WC_ALIBIFLDS)
        btnClearHk.Text = mDictionary.GetText("TXT_WC_CLEARHK", DTXT_WC_CLEARHK)
        chkStability.Text = mDictionary.GetText("TXT_WC_STABLE", DTXT_WC_STABLE)
        lblTime.Text = mDictionary.GetText("TXT_WC_INTERVAL_TIME", DTXT_WC_INTERVAL_TIME)
        chkDirect.Text = mDictionary.GetText("TXT_WC_SENDDIRECT", DTXT_WC_SENDDIRECT)
        chkShiftDigits.Text = mDictionary.GetText("TXT_WC_SHIFTDIGITS", DTXT_WC_SHIFTDIGITS)

        Dim pkey As KeybCode
        Dim kbd As New Keyboard

        SerialConf = New HotKeyConfig
        OldHotKeyConf = New HotKeyConfig

        ' Both objects come from the same file so that an unchanged dialog yields two matching
        ' configurations.
        If mInstance > 0 Then
            SerialConf = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig" & (mInstance + 1).ToString & ".xml")
            OldHotKeyConf = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig" & (mInstance + 1).ToString & ".xml")

        Else
            SerialConf = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig.xml")
            OldHotKeyConf = HotKeyConfig.DeSerializeConfiguration("HotKeyConfig.xml")
        End If

        mFields = SerialConf.Fields
        ' Modifiers is a bit mask; each modifier box is ticked when its flag bit is set, e.g.
        ' Control plus Shift ticks two boxes.
        If (SerialConf.Modifiers And GlobalHotKeyListener.HotKeyModifierFlags.MOD_CONTROL) <> 0 Then
            chkCTRL.Checked = True
        End If
        If (SerialConf.Modifiers And GlobalHotKeyListener.HotKeyModifierFlags.MOD_ALT) <> 0 Then
            chkALT.Checked = True
        End If
        If (SerialConf.Modifiers And GlobalHotKeyListener.HotKeyModifierFlags.MOD_SHIFT) <> 0 Then
            chkSHIFT.Checked = True
        End If

        ' Any footer other than the three known strings, including an empty one, selects None.
        Select Case SerialConf.Footer
            Case "CR" : rbtCR.Checked = True
            Case "CRLF" : rbtCRLF.Checked = True
            Case "TAB" : rbtTAB.Checked = True
            Case Else : rbtNone.Checked = True
        End Select

        chkUM.Checked = SerialConf.SendUM
        chkPID.Checked = SerialConf.AlibiPID

        ' Items are added in Keyboard order; vkey 0 means no hot key, so nothing is selected,
        ' otherwise the item whose code matches is selected through the combo text.
        For Each pkey In kbd
            Me.lstKey.Items.Add(pkey.Name)

            If SerialConf.vkey = 0 Then
            Else
                If pkey.Code = SerialConf.vkey Then
                    Me.lstKey.Text = pkey.Name
                End If
            End If
        Next

        chkStartMode.Checked = SerialConf.StartIconized

        Dim port As Dallaza.Communication.SerialPort
        Dim fn As String
        If mInstance > 0 Then
            fn = "Port" & (mInstance + 1).ToString & ".xml"

        Else
            fn = "Port.xml"
        End If

        ' Only the description is used here, to show the current port settings in the label.
        port = New Dallaza.Communication.SerialPort(Dallaza.Communication.Rs232.DeSerializePort(fn))
        lblSerialPort.Text = port.Description

        'popolate language combo
        Dim languageFound As Boolean = False
        Dim langCount As Integer = 0
        ' Each .ini file in the Language folder under the program directory becomes a combo entry.
        Dim LangFiles As String() = System.IO.Directory.GetFiles(Application.StartupPath + "\Language", "*.ini")
        Dim LangFile As String
        For Each LangFile In LangFiles
            Dim bLangFile() As String
            ' Keeps the part after the last separator and strips ".ini": for "English.ini" InStr
            ' gives 8 (one-based), so Substring(0, 7) yields "English".
            bLangFile = LangFile.Split("\"c, "/"c)
            Dim language As String = bLangFile(bLangFile.Length - 1)

            If InStr(language, ".ini") > 0 Then
                language = language.Substring(0, InStr(language, ".ini") - 1)
            End If

            ' Languages.ini is skipped, compared case-insensitively.
            If language.ToUpper(System.Globalization.CultureInfo.InvariantCulture) <> "LANGUAGES" Then

                Me.cboLanguage.Items.Add(language)
                If language = mDictionary.Language Then
                    languageFound = True
                End If
                langCount = langCount + 1
            End If

        Next

        ' With no usable language file the combo still gets one entry, so selecting index 0 below
        ' cannot fail.
        If langCount = 0 Then
            Me.cboLanguage.Items.Add("English")
        End If

        ' If the current dictionary language has no file, the first entry is shown instead.
        If languageFound = True Then
            Me.cboLanguage.Text = mDictionary.Language
        Else
            Me.cboLanguage.SelectedIndex = 0
        End If


        ' times: interval time is ms notation
        Dim iTime As Integer = SerialConf.IntervalTime

        ' Formats milliseconds as seconds with two decimals: 2500 gives 2 and 50, so "2.50"; 1050
        ' gives 1 and 5, padded to "1.05"; a remainder under 10 ms is dropped.
        Dim secTime As Integer = (iTime \ 1000)
        Dim centSecTime As Integer = iTime Mod 1000
        centSecTime = centSecTime \ 10
        Dim secStr As String = secTime.ToString
        Dim centSecStr As String = centSecTime.ToString
        While centSecStr.Length < 2
            centSecStr = "0" & centSecStr
        End While
        Me.txtIntervalTime.Text = secStr & "." & centSecStr

        Me.chkStability.Checked = SerialConf.SendStableWeight
        Me.chkDirect.Checked = SerialConf.UseSendKey
        Me.chkShiftDigits.Checked = SerialConf.ShiftDigits
        ' Shift + Digit is only editable while direct sending is ticked; chkDirect_CheckedChanged
        ' keeps this in step afterwards.
        Me.chkShiftDigits.Enabled = Me.chkDirect.Checked

    End Sub

    ''' <summary>
    ''' Copies the controls back into SerialConf, saves it and closes the form.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click

        SerialConf.IntervalTime = GetIntervalTime()
        ' Zero (empty box or no digits) is allowed; any other value below
        ' FConsole.MIN_INTERVAL_TIME shows an error and leaves the dialog open without saving.
        If SerialConf.IntervalTime <> 0 Then
            If SerialConf.IntervalTime < FConsole.MIN_INTERVAL_TIME Then
                MessageBox.Show(mDictionary.GetText("TXT_WC_SMALL_INTERVAL", DTXT_WC_SMALL_INTERVAL), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Me.txtIntervalTime.Focus()
                Exit Sub
            End If
        End If

        Dim pkey As KeybCode
        Dim kbd As New Keyboard
        ' Rebuilt from zero; adding each distinct flag at most once gives the same result as a
        ' bitwise Or.
        SerialConf.Modifiers = 0

        Dim bModifierChecked As Boolean = False

        If chkCTRL.Checked Then
            SerialConf.Modifiers += GlobalHotKeyListener.HotKeyModifierFlags.MOD_CONTROL
            bModifierChecked = True
        End If
        If chkALT.Checked Then
            SerialConf.Modifiers += GlobalHotKeyListener.HotKeyModifierFlags.MOD_ALT
            bModifierChecked = True
        End If
        If chkSHIFT.Checked Then
            SerialConf.Modifiers += GlobalHotKeyListener.HotKeyModifierFlags.MOD_SHIFT
        End If

        ' These strings must match the Select Case in FConfig_Load so the choice reloads
        ' correctly.
        If rbtCR.Checked Then
            SerialConf.Footer = "CR"
        ElseIf rbtCRLF.Checked Then
            SerialConf.Footer = "CRLF"
        ElseIf rbtTAB.Checked Then
            SerialConf.Footer = "TAB"
        ElseIf rbtNone.Checked Then
            SerialConf.Footer = ""
        End If

        SerialConf.SendUM = chkUM.Checked

        SerialConf.AlibiPID = chkPID.Checked
        SerialConf.Fields = mFields

        ' Stays 0 when no key is selected, which FConfig_Load reads as no hot key; otherwise the
        ' code is found by matching the display name.
        SerialConf.vkey = 0
        If Me.lstKey.SelectedIndex >= 0 Then
            For Each pkey In kbd

                If pkey.Name = Me.lstKey.Text Then
                    SerialConf.vkey = pkey.Code
                    Exit For
                End If
            Next

        End If

        SerialConf.StartIconized = chkStartMode.Checked
        SerialConf.SendStableWeight = chkStability.Checked
        SerialConf.UseSendKey = chkDirect.Checked
        SerialConf.ShiftDigits = chkShiftDigits.Checked

        ' Saved to the same instance-dependent file name that FConfig_Load read.
        If mInstance > 0 Then
            SerialConf.SerializeConfiguration("HotKeyConfig" & (mInstance + 1).ToString & ".xml")
        Else
            SerialConf.SerializeConfiguration("HotKeyConfig.xml")
        End If
        ' The result depends on how HotKeyConfig defines equality; HotKeysModified is what EDIT
        ' hands back to the caller.
        If Object.Equals(OldHotKeyConf, SerialConf) Then
            HotKeysModified = False
        Else
            HotKeysModified = True
        End If

        'salvo in mlanguage il testo del combo
        mLanguage = Me.cboLanguage.Text

        ' Disposing closes the modal form so ShowDialog in EDIT returns; mLanguage is set just
        ' before, so Language stays readable afterwards.
        MyBase.Dispose()

    End Sub
    ''' <summary>
    ''' Shows the dialog modally over owner and reports whether the hot-key configuration changed;
    ''' returns False on cancel.
    ''' </summary>
    Public Function EDIT(ByVal owner As Form) As Boolean
        Me.ShowDialog(owner)

        Return HotKeysModified
    End Function

    ''' <summary>
    ''' Opens the port's own configuration dialog for this instance's port file, then reads the file
    ''' again so the label shows the settings as they are after that dialog closes.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfig.Click
        Dim port As Dallaza.Communication.SerialPort
        Dim fn As String
        If mInstance > 0 Then
            fn = "Port" & (mInstance + 1).ToString & ".xml"

        Else
            fn = "Port.xml"
        End If

        port = New Dallaza.Communication.SerialPort(Dallaza.Communication.Rs232.DeSerializePort(fn))
        port.Config(FConsole.Dict, True, fn, False)
        port = New Dallaza.Communication.SerialPort(Dallaza.Communication.Rs232.DeSerializePort(fn))

        'aggiorno la descrizione della porta nella lable
        lblSerialPort.Text = port.Description

    End Sub

    ''' <summary>
    ''' Holds the combo text only after OK; after a cancel it remains Nothing.
    ''' </summary>
    Public ReadOnly Property Language() As String
        Get
            Return Me.mLanguage
        End Get

    End Property


    ''' <summary>
    ''' The edited field list is kept only when the sub-dialog reports Ok, and reaches the file only
    ''' when this form is confirmed with OK.
    ''' </summary>
    Private Sub btnFields_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFields.Click
        Dim form As New FAlibiFields(mFields)

        form.ShowDialog(Me)
        If form.Ok Then
            mFields = form.Fields
        End If
        form.Dispose()
    End Sub
#Region "(Private) Event Handlers"
#Region "    Private handlers"

    ''' <summary>
    ''' After this, OK stores vkey 0 and Modifiers 0.
    ''' </summary>
    Private Sub btnClearHk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearHk.Click
        Me.lstKey.SelectedIndex = -1
        Me.chkCTRL.Checked = False
        Me.chkALT.Checked = False
        Me.chkSHIFT.Checked = False
    End Sub
    ''' <summary>
    ''' Reads the interval box as seconds with up to two decimals and returns milliseconds. The
    ''' regex is not anchored, so it takes the first run of digits: "1.5" pads "5" to "50" and gives
    ''' 1500; "0.123" keeps "12" and gives 120; "1,5" matches only "1" and gives 1000; text with no
    ''' digits gives 0.
    ''' </summary>
    Private Function GetIntervalTime() As Integer
        Dim timestr As String = Me.txtIntervalTime.Text
        If timestr = "" Then
            Return 0
        End If
        Dim timeExpr As New Regex("(?<intpart>\d+)(\.(?<decpart>\d+))?")
        Dim myMatch As Match = timeExpr.Match(Me.txtIntervalTime.Text)
        Dim milliTime As Integer = 0
        If myMatch.Success Then
            Dim intPart As String = myMatch.Groups("intpart").Value
            Dim decPart As String = myMatch.Groups("decpart").Value
            Dim secPart As Integer = Integer.Parse(intPart)
            Dim millisecPart As Integer = 0
            ' Padding to two digits makes one decimal mean tenths, e.g. ".5" becomes 50
            ' hundredths.
            While decPart.Length < 2
                decPart = decPart & "0"
            End While
            If decPart.Length > 2 Then
                decPart = decPart.Substring(0, 2)
            End If
            If decPart <> "" Then
                millisecPart = Integer.Parse(decPart)
            End If
            While millisecPart > 99
                millisecPart = millisecPart \ 10
            End While
            milliTime = secPart * 1000 + millisecPart * 10

        End If
        Return milliTime
    End Function

    Private Sub lblTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblTime.Click

    End Sub
    Private Sub chkUM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUM.CheckedChanged

    End Sub
    Private Sub lblSerialPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSerialPort.Click

    End Sub
    Private Sub chkStartMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStartMode.CheckedChanged

    End Sub
    Private Sub lblLanguage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblLanguage.Click

    End Sub
    Private Sub cboLanguage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLanguage.SelectedIndexChanged

    End Sub
    Private Sub chkPID_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPID.CheckedChanged

    End Sub
    Private Sub chkStability_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStability.CheckedChanged

    End Sub
    ''' <summary>
    ''' Pressing a key that appears in the list selects it; the position found in a fresh Keyboard
    ''' equals the list index because FConfig_Load filled the list in the same order. Keys not in
    ''' the list are ignored.
    ''' </summary>
    Private Sub lstKey_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lstKey.KeyDown
        Dim kbd As New Keyboard
        Dim i As Integer = 0
        Dim iXtract As Integer = -1
        For Each onekey As KeybCode In kbd
            If onekey.Code = e.KeyCode Then
                iXtract = i
                Exit For
            End If
            i = i + 1
        Next
        If iXtract < 0 Then
            Exit Sub
        Else
            Me.lstKey.SelectedIndex = iXtract
        End If
    End Sub
    Private Sub chkDirect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDirect.CheckedChanged
        Me.chkShiftDigits.Enabled = Me.chkDirect.Checked
    End Sub
#End Region

#End Region
End Class
