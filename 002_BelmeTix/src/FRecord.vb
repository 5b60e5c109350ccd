' Shows a table record in a modal dialog, one editor per field, and returns the edited record, or
' Nothing when the user cancels. Edit splits the record's semicolon-separated value, stacks a
' UField or UFieldsGroup for each shown field, and tags each one with its 1-based column.
' cmdOK_Click then joins the values back in column order, taking hidden columns from the stored
' value. Grouped editors can have a help button, scrolling kept in step with linked groups, and a
' selection-mode checkbox that saves the field's view and closes the dialog. FormClosing blocks
' closing until a button handler has allowed it.
Imports System.Globalization
Imports Dallaza.Dictionary
Public Class FRecord

    ''' <summary>
    ''' Set only by cmdOK_Click on success; Edit returns the record only when it is True.
    ''' </summary>
    Dim bFlag As Boolean
    Dim m_Record As Record
    ''' <summary>
    ''' FormClosing cancels every close while this is False, so a failed OK keeps the dialog open.
    ''' </summary>
    Dim mCloseAllowed As Boolean
    ''' <summary>
    ''' Grouped editors in the order they were created; ScrollPage walks this list to find the
    ''' linked groups.
    ''' </summary>
    Dim mGroups As List(Of UFieldsGroup)
    ''' <summary>
    ''' Set while ScrollPage moves other groups, so that it does not react to the positions it sets
    ''' itself.
    ''' </summary>
    Dim mUpdating As Boolean
    Dim m_Table As Table
    Dim m_ListmodeChanged As Boolean
    ''' <summary>
    ''' Cleared while ChkListCheckedChanged reverts a checkbox, so the revert does not ask the
    ''' question again.
    ''' </summary>
    Dim m_LictModeChangeEvEnabled As Boolean = True

    ''' <summary>
    ''' The first editor created; FRecord_Load gives it focus.
    ''' </summary>
    Dim mFirstcontrol As Control = Nothing

    Const DTXT_EDIT_RECORD As String = "Edit record"
    Const DTXT_OK As String = "&Ok"
    Const DTXT_CANCEL As String = "&Cancel"
    Const DTXT_MISSINGVALUE As String = "Insert the value of the field {0}"
    Const DTXT_SELECTION_MODE As String = "Selection mode"
    Const DTXT_SELECTION_MODE_ASK As String = "Any changes to the present record will be lost. Continue?"

    Public Function Edit(ByVal mRecord As Record, ByVal mTable As Table, Optional ByVal FormParent As IWin32Window = Nothing) As Record
        m_ListmodeChanged = False

        LoadLanguage()

        m_Table = mTable

        Dim res As Record

        Dim f As UField
        Dim cGroup As UFieldsGroup
        Dim fscStr As FieldStructure
        Dim j As Integer
        Dim fvy As Integer

        Dim Top As Integer
        Dim i As Integer
        Dim Vect() As String
        Dim bi As Integer

        m_Record = mRecord

        ' Vect holds one entry per column of the table, including columns that are not shown.
        Vect = m_Record.Value.Split(";")

        Dim gci As Integer = 0

        Top = 0

        'configure
        bi = 0
        ' When this is True, fields whose RW flags lack "W" get no editor, but their column index
        ' is still counted.
        Dim chide As Boolean = Configuration.DeSerializeConfiguration.ReadOnlyDbFieldsHidden
        Dim fsccount As Integer = 0
        Dim fscWcount As Integer = 0

        ' bi is the 0-based column index into Vect, and Tag = bi + 1 is the 1-based column that
        ' cmdOK_Click writes to. For example, with a hidden first field, the second field gets Tag
        ' 2.
        For Each fscStr In mTable.Fields

            If InStr(fscStr.RW.ToUpper(CultureInfo.InvariantCulture), "W") > 0 OrElse Not chide Then
                fsccount = fsccount + 1
                If InStr(fscStr.RW.ToUpper(CultureInfo.InvariantCulture), "W") > 0 Then
                    fscWcount = fscWcount + 1
                End If
                If fscStr.Number = 0 Then

                    ' i is not assigned anywhere in this method, so it is 0 here.
                    f = New UField(i, m_Record.RecordScale, Nothing)
                    If mFirstcontrol Is Nothing Then
                        mFirstcontrol = f
                    End If

                    f.Location = New Point(0, Top)

                    f.Field = fscStr
                    f.Tables = mTable.Parent
                    f.Tag = bi + 1
                    Try
                        ' A value string with fewer entries than there are fields makes Vect(bi)
                        ' throw; the editor is then left empty, and Finally still moves bi on.
                        f.Value = Vect(bi)
                    Catch ex As Exception

                    Finally
                        bi += 1
                    End Try

                    pnlControls.Controls.Add(f)

                    f.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top

                    ' Only writable fields get a tab stop, numbered in the order they are shown;
                    ' read-only ones are skipped by Tab.
                    If InStr(fscStr.RW.ToUpper(CultureInfo.InvariantCulture), "W") > 0 Then
                        f.TabIndex = fvy
                        fvy += 1
                    Else
                        f.TabStop = False
                    End If
                    Top += f.Height
                Else
                    cGroup = New UFieldsGroup(m_Record.RecordScale)
                    If mFirstcontrol Is Nothing Then
                        mFirstcontrol = cGroup
                    End If

                    cGroup.Location = New Point(0, Top)

                    cGroup.Tables = mTable.Parent
                    cGroup.Tag = bi + 1

                    Try
                        ' As for UField, a missing entry in the value string leaves the group
                        ' empty.
                        cGroup.Value = Vect(bi)
                    Catch ex As Exception

                    End Try

                    cGroup.Field = fscStr

                    AddHandler cGroup.SaveProgress, AddressOf SetBar
                    pnlControls.Controls.Add(cGroup)

                    cGroup.Anchor = AnchorStyles.Left Or AnchorStyles.Top
                    cGroup.GroupId = gci


                    cGroup.TabPage1.Tag = cGroup
                    If fscStr.LinkedFields IsNot Nothing AndAlso fscStr.LinkedFields.Length > 0 Then
                        ' Only groups whose field lists linked fields raise ScrollPage when
                        ' scrolled.
                        AddHandler cGroup.TabPage1.Scroll, AddressOf ScrollPage
                    End If

                    If mGroups Is Nothing Then
                        mGroups = New List(Of UFieldsGroup)
                    End If
                    mGroups.Add(cGroup)

                    cGroup.TabIndex = fvy
                    fvy += 1

                    Top += cGroup.Height

                    Dim flagMulti As Boolean
                    Dim flagSingle As Boolean

                    flagMulti = False


                    Dim ms As Scale

                    Dim xmlSetupFile As String

                    ' Structure.xml is rebuilt from the scale's setup each time a group is shown,
                    ' and the stored view of the field is read from it.
                    ms = New Scale(m_Table.Parent.IDScale, Nothing)


                    Dim s As Setup
                    s = New Setup(ms)

                    xmlSetupFile = s.XmlSetupFile
                    Dim xmlStructure As String

                    xmlStructure = Application.StartupPath & "\" & "Structure.xml"

                    If FScale.SaveXmlArchivesStructure(ms, xmlSetupFile, xmlStructure) Then
                        Dim AS1 As ArchivesStructure
                        Dim ii1 As FieldStructure = Nothing
                        AS1 = New ArchivesStructure
                        AS1.CompileStructure(xmlStructure, False)
                        For Each ICS As ArchiveStructure In AS1.Items
                            If ICS.Index = m_Table.Index Then
                                ' bi has not yet moved past this group here, so it indexes this
                                ' group's own field in the compiled structure.
                                If ICS.Fields(bi).FKView = FieldStructure.TLinkedFieldView.LFV_MULTI Then
                                    flagMulti = True
                                    flagSingle = fscStr.FKView = FieldStructure.TLinkedFieldView.LFV_SINGLE
                                    ii1 = fscStr
                                End If
                                Exit For
                            End If
                        Next

                        If flagMulti Then
                            Dim mc As New CheckBox
                            mc.AutoSize = True
                            Dim ts As String = FMain.Dictionary.GetText("TXT_SELECTION_MODE", DTXT_SELECTION_MODE)
                            mc.Text = ts
                            ' The box starts ticked when the field's current view is single, and
                            ' it is placed near the group's right edge.
                            mc.Checked = flagSingle

                            mc.Top = cGroup.Top + 2
                            mc.Left = cGroup.Left + cGroup.Width - mc.Width - 25
                            mc.Tag = ii1
                            pnlControls.Controls.Add(mc)
                            mc.BringToFront()

                            AddHandler mc.CheckedChanged, AddressOf ChkListCheckedChanged

                        End If
                    End If
                    If fscStr.Help <> "" Then

                        Dim btn As New Button
                        btn.Size = cmdHelp.Size
                        btn.FlatStyle = cmdHelp.FlatStyle
                        btn.FlatAppearance.BorderColor = cmdHelp.FlatAppearance.BorderColor
                        btn.FlatAppearance.BorderSize = cmdHelp.FlatAppearance.BorderSize
                        btn.BackColor = cmdHelp.BackColor
                        btn.BackgroundImage = cmdHelp.BackgroundImage
                        btn.Image = cmdHelp.Image
                        Dim sz As SizeF
                        Using g As Graphics = Graphics.FromHwnd(Handle)
                            sz = g.MeasureString(cGroup.TabControl1.TabPages(0).Text, cGroup.TabControl1.Font)
                        End Using
                        ' The help button sits 15 pixels past the measured width of the first
                        ' tab's caption, so it does not cover that caption.
                        btn.Left = cGroup.Left + CInt(sz.Width) + 15

                        btn.Top = cGroup.Top + 1

                        btn.Tag = fscStr.Help
                        AddHandler btn.Click, AddressOf btnHelp_Click
                        pnlControls.Controls.Add(btn)
                        btn.BringToFront()

                    End If

                    bi += 1


                End If
                gci += 1
                j = j + 1
            Else
                ' Hidden fields still take up a column position, which keeps the Tag values
                ' matched to the stored value.
                bi = bi + 1
            End If
        Next

        ' When no field can be shown, no dialog opens and the result is Nothing.
        If fsccount = 0 Then
            Return Nothing
        End If

        Dim d As Integer
        ' For example, fields 600 pixels tall give a height of 680, unless the screen's working
        ' area minus 35 is smaller.
        d = Top + 80
        If d > Screen.PrimaryScreen.WorkingArea.Height - 35 Then
            d = Screen.PrimaryScreen.WorkingArea.Height - 35
        End If
        Me.Height = d

        cmdOK.TabIndex = fvy
        cmdCancel.TabIndex = fvy + 1

        ' With nothing writable the dialog only views the record, so the single remaining button
        ' takes the OK caption and cancels.
        If fscWcount = 0 Then
            cmdCancel.Text = cmdOK.Text
            cmdOK.Visible = False
        End If

        ' Centres the progress bar vertically on the OK button.
        pgbBar.Location = New Point(pgbBar.Location.X, cmdOK.Location.Y + cmdOK.Size.Height \ 2 - pgbBar.Size.Height \ 2)
        If FormParent IsNot Nothing Then
            Me.ShowDialog(FormParent)
        Else
            Me.ShowDialog(nFMain)
        End If

        ' bFlag is read only after ShowDialog returns, so it reflects the button that closed the
        ' dialog.
        If bFlag Then
            res = m_Record
        Else
            res = Nothing
        End If

        Return res

    End Function
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As EventArgs)
        MessageBox.Show(sender.Tag, Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub ChkListCheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

        If Not m_LictModeChangeEvEnabled Then
            Return
        End If
        Dim chk As CheckBox = sender

        ' Yes saves the new view of the field and closes through Cancel, which discards unsaved
        ' edits to the record; the caller can see this through ListmodeChanged. No restores the
        ' previous tick.
        Select Case MessageBox.Show(FMain.Dictionary.GetText("TXT_SELECTION_MODE_ASK", DTXT_SELECTION_MODE_ASK), Dallaza.Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            Case Windows.Forms.DialogResult.Yes
                ' With Yes but no field in Tag, nothing happens and the box keeps its new state.
                If chk.Tag IsNot Nothing Then

                    Dim fs As FieldStructure
                    fs = chk.Tag
                    fs.FKView = IIf(chk.Checked, FieldStructure.TLinkedFieldView.LFV_SINGLE, FieldStructure.TLinkedFieldView.LFV_MULTI)
                    fs.Save()
                    m_ListmodeChanged = True
                    cmdCancel.PerformClick()
                    Return

                End If
            Case Else
                m_LictModeChangeEvEnabled = False
                chk.Checked = Not chk.Checked
                m_LictModeChangeEvEnabled = True
        End Select


    End Sub
    Private Sub ScrollPage(ByVal sender As Object, ByVal e As ScrollEventArgs)
        If Not mUpdating Then
            If mGroups IsNot Nothing AndAlso mGroups.Count > 1 Then
                Dim cgroup As UFieldsGroup
                Dim tmp1 As UFieldsGroup
                tmp1 = sender.tag
                For Each cgroup In mGroups
                    If cgroup.GroupId <> tmp1.GroupId Then
                        If IsLinked(cgroup.GroupId) Then
                            mUpdating = True
                            ' AutoScrollPosition reads as negative offsets but is set with
                            ' positive ones, hence the sign change: a source at (0, -120) moves
                            ' each linked group to (0, 120).
                            cgroup.TabPage1.AutoScrollPosition = New Point(-tmp1.TabPage1.AutoScrollPosition.X, -tmp1.TabPage1.AutoScrollPosition.Y)
                            mUpdating = False
                        End If
                    End If
                Next cgroup
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True when any field of the table lists fidx among its linked fields; fidx is
    ''' compared with GroupId, which is the count of shown fields before the group.
    ''' </summary>
    Private Function IsLinked(ByVal fidx As Integer) As Boolean
        Dim fs As FieldStructure
        For Each fs In m_Table.Fields
            If fs.LinkedFields IsNot Nothing AndAlso fs.LinkedFields.Length > 0 Then
                For Each v As Integer In fs.LinkedFields
                    If v = fidx Then
                        Return True
                    End If
                Next
            End If
        Next
        Return False
    End Function


    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim s As String
        Dim ct As Control
        Dim co As Integer

        Dim mf As UField
        Dim orig() As String = m_Record.Value.Split(";")
        s = ""
        ' Set early so the close goes ahead on success; both validation failures set it back to
        ' False.
        mCloseAllowed = True
        ' co is the next 1-based column to be written to s.
        co = 1

        For Each ct In pnlControls.Controls

            If TypeOf ct Is UField Then
                mf = CType(ct, UField)
                ' Adds the stored value for each column skipped since the last control, so columns
                ' hidden in the form keep their values.
                While co < CInt(mf.Tag)
                    If co <= orig.Length Then s = s & orig(co - 1)
                    s = s & ";"
                    co = co + 1
                End While
                If mf.Field.Compulsory Then
                    ' The first empty compulsory field stops the save with a message; nothing is
                    ' written to m_Record.
                    If mf.Value = "" Then
                        MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_MISSINGVALUE", DTXT_MISSINGVALUE), mf.Field.Name), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        mCloseAllowed = False
                        Return

                    End If
                End If

                s += mf.Value & ";"

            Else
                If TypeOf ct Is UFieldsGroup Then
                    Dim gp As UFieldsGroup
                    Dim ss As String
                    gp = CType(ct, UFieldsGroup)
                    While co < CInt(gp.Tag)
                        If co <= orig.Length Then s = s & orig(co - 1)
                        s = s & ";"
                        co = co + 1
                    End While
                    ss = gp.Value
                    ' A group value containing "x" stops the save without a message, and the
                    ' dialog stays open.
                    If InStr(ss, "x") > 0 Then
                        mCloseAllowed = False
                        Return
                    End If
                    s += ss & ";"

                End If
            End If

            ' Only editors carry Integer tags; checkboxes hold a FieldStructure and help buttons a
            ' String, so they do not move co on.
            If ct.Tag IsNot Nothing AndAlso TypeOf ct.Tag Is Integer Then
                co = co + 1
            End If

        Next


        ' Adds the stored value of every remaining field, each with its separator.
        While co <= m_Record.Fields.Count
            If co <= orig.Length Then s = s & orig(co - 1)
            s = s & ";"
            co = co + 1
        End While

        m_Record.Value = s

        bFlag = True

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        bFlag = False
        ' Allows the close without setting bFlag, so Edit returns Nothing.
        mCloseAllowed = True
    End Sub

    Private Sub LoadLanguage()

        ' Each text comes from the dictionary, with the English constant as the default.
        Me.Text = FMain.Dictionary.GetText("TXT_EDIT_RECORD", DTXT_EDIT_RECORD)

        cmdOK.Text = FMain.Dictionary.GetText("TXT_ST_OK", DTXT_OK)
        cmdCancel.Text = FMain.Dictionary.GetText("TXT_ST_CANCEL", DTXT_CANCEL)

    End Sub

    Private Sub FRecord_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Not mCloseAllowed Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' A negative value hides the bar. DoEvents lets the bar repaint while a group is saving.
    ''' </summary>
    Public Sub SetBar(ByVal value As Integer)
        If value >= 0 Then
            pgbBar.Value = value
            pgbBar.Visible = True
        Else
            pgbBar.Visible = False
        End If
        Application.DoEvents()
    End Sub

    Public ReadOnly Property ListmodeChanged() As Boolean
        Get
            Return m_ListmodeChanged

        End Get
    End Property

    Private Sub FRecord_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If mFirstcontrol IsNot Nothing Then
            ' The first control gets focus only when it is a single field, through both the
            ' control and UField.SetFocus.
            If TypeOf mFirstcontrol Is UField Then
                mFirstcontrol.Focus()
                CType(mFirstcontrol, UField).SetFocus()
            End If
        End If
    End Sub


End Class
