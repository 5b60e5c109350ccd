''' <summary>
''' Shows one repeated field as a group on the first tab page, either as a stack of UField controls
''' with one per repetition, or as a single UTexts control whose entries are texts from a foreign
''' table. The stored value is a run of fixed-width slots, one per repetition, each holding a record
''' index. Tables and Value must be set before Field, because the Field setter builds the controls
''' and fills them from both. Reading Value rebuilds the slot string from the controls. For the
''' UTexts form it also maps texts to foreign records, reuses or frees records for new texts, saves
''' the foreign table and reports progress through SaveProgress.
''' </summary>
Public Class UFieldsGroup
    ''' <summary>
    ''' Format passed with the key "TXT_FKSAVE_ERROR" to FMain.Dictionary.GetText; {0} receives the
    ''' field name.
    ''' </summary>
    Private Const DTXT_FKSAVE_ERROR As String = "Cannot save all the elements of the field {0}"
    Private m_Field As FieldStructure
    Private m_Tables As Tables
    Private m_Value As String
    Private m_GroupId As Integer

    Private mScale As Scale

    ''' <summary>
    ''' Raised with percentages from 0 to 100 while texts are resolved and the foreign table is
    ''' saved, then with -1 once the sequence ends.
    ''' </summary>
    Public Event SaveProgress(ByVal value As Integer)

    Public Sub New(ByVal sc As Scale)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mScale = sc

    End Sub
    Public Property Field() As FieldStructure
        Get
            Return Me.m_Field
        End Get
        Set(ByVal Value As FieldStructure)
            Dim i As Integer

            m_Field = Value
            Dim size As Integer = m_Field.FieldSize
            '
            'Define el caption
            '
            Me.TabControl1.TabPages(0).Text = m_Field.Name
            If m_Field.Number > 1 Then
                ' For example a field named Size with Number 3 gets the caption "Size 1 - 3".
                Me.TabControl1.TabPages(0).Text &= " 1 - " & m_Field.Number.ToString
            End If
            If m_Field.FKView = FK_VIEWS.LISTA Then
                Dim pos As Integer = 0
                For i = 1 To m_Field.Number
                    Dim fld As New UField(i, mScale, Me)
                    fld.Location = New System.Drawing.Point(0, pos)
                    fld.Field = m_Field
                    fld.Caption &= " " & i.ToString
                    fld.Tables = m_Tables
                    Try
                        ' Repetition i reads slot i of m_Value, so with FieldSize 4 repetition 3
                        ' takes characters 8 to 11. When m_Value is Nothing or too short, the
                        ' exception is swallowed and that UField keeps no value.
                        fld.Value = m_Value.Substring((i - 1) * size, size)
                    Catch ex As Exception
                    End Try
                    Me.TabControl1.TabPages(0).Controls.Add(fld)
                    fld.Anchor = AnchorStyles.Left Or AnchorStyles.Top
                    ' Each UField is placed directly below the previous one.
                    pos += fld.Height
                Next i
            Else
                Dim fk_table As Integer = m_Field.ForeignTable
                ' The width of each text entry comes from the first field of the foreign table.
                Dim text_size As Integer = m_Tables(fk_table).Fields(0).FieldSize
                Dim utext As New UTexts(m_Field.Number, text_size)
                utext.Location = New Point(10, 5)
                Me.TabControl1.TabPages(0).Controls.Add(utext)
                utext.Anchor = AnchorStyles.Left Or AnchorStyles.Top
                For i = 1 To m_Field.Number
                    Dim index As Integer
                    Try
                        ' The slot text is converted implicitly to a record index. A non-numeric
                        ' slot, a missing value or a bad index is swallowed and leaves entry i-1
                        ' blank. Only the part of the record before the first ";" is shown.
                        index = m_Value.Substring((i - 1) * size, size)
                        Dim values() As String = m_Tables(m_Field.ForeignTable).Records(index).Value.Split(";")
                        utext(i - 1) = values(0)
                    Catch ex As Exception
                    End Try
                Next
            End If
        End Set
    End Property
    Public Property Tables() As Tables
        Get
            Return Me.m_Tables
        End Get
        Set(ByVal Value As Tables)
            m_Tables = Value
        End Set
    End Property
    Public Property Value() As String
        Get
            Dim c As Control
            Dim value_i As String = ""
            Dim value_rec As String = ""
            ' last_value holds the position of the last non-empty UField and index counts UFields
            ' in control order. Gaps between filled entries are therefore written as zero slots,
            ' while leading and trailing empty entries add nothing.
            Dim last_value As Integer = -1
            Dim index As Integer = 0
            For Each c In Me.TabControl1.TabPages(0).Controls
                If TypeOf c Is UField Then
                    Dim u As UField = c
                    If u.Value <> "" AndAlso u.Value <> "-1" Then
                        ' Example with FieldSize 4 and entries "", "7", "", "12": position 1 gives
                        ' "0007", position 2 is skipped, and position 3 first fills one "0000" and
                        ' then adds "0012", giving "000700000012".
                        If last_value >= 0 AndAlso last_value < index - 1 Then
                            For i As Integer = last_value + 1 To index - 1
                                value_i &= New String("0", m_Field.FieldSize)
                                value_rec &= New String("0", m_Field.FieldSize)
                            Next
                        End If
                        value_i &= u.Value.PadLeft(m_Field.FieldSize, "0")
                        value_rec &= u.Value.PadLeft(m_Field.FieldSize, "0")
                        last_value = index
                    End If
                    index += 1
                ElseIf TypeOf c Is UTexts Then
                    ' m_Value still holds the previous slots here. ResolveForeignRecords reads it
                    ' to work out which records become unused, and this copy is what is kept if
                    ' any text stays unresolved.
                    Dim aux_Value As String = Me.m_Value
                    Dim u As UTexts = c
                    Dim comp_ut() As String = u.Value
                    value_i &= ResolveForeignRecords(comp_ut)
                    ' All entries are reset to white before the unresolved ones are marked.
                    u.TextsBackColor(Color.White)
                    If InStr(value_i, "x") > 0 Then
                        Dim nr As Integer = 0
                        Dim is_visible As Boolean = False
                        ' The result is walked in 4-character slots, the width of the "xxxx"
                        ' marker. Each marked slot turns its entry red, and the first one is
                        ' scrolled into view.
                        While nr * 4 < value_i.Length
                            If value_i.Substring(nr * 4, 4).StartsWith("x") Then
                                u.TextBackColor(nr, Color.Red)
                                If Not is_visible Then
                                    is_visible = True
                                    u.TextMakeVisible(nr)
                                End If
                            Else
                                u.TextBackColor(nr, Color.White)
                            End If
                            nr += 1
                        End While
                        ' With an unresolved entry the stored value stays as before, while the
                        ' returned string still carries the "xxxx" markers.
                        value_rec = aux_Value
                    Else
                        value_rec = value_i
                    End If
                End If
            Next
            ' m_Value gets the stored form and the caller gets the returned form; they differ only
            ' when an entry stayed unresolved.
            m_Value = value_rec.TrimEnd
            Return value_i.TrimEnd
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property
    Public Property GroupId() As Integer
        Get
            Return Me.m_GroupId
        End Get
        Set(ByVal Value As Integer)
            m_GroupId = Value
        End Set
    End Property
    ''' <summary>
    ''' Selects recs(0) in the sender's combo, then places each further record in the UFields that
    ''' follow the sender, skipping item 0 of every combo. sender_index grows by one for every
    ''' UField tested past it. With the sender at MyIndex 2, recs(1) goes to the first UField in
    ''' control order whose MyIndex exceeds 2, and a UField whose combo has no match is passed over
    ''' unfilled.
    ''' </summary>
    Public Sub SelectRecords(ByVal sender As UField, ByVal recs() As Record)
        For i As Integer = 1 To sender.ComboSelection.Items.Count - 1
            If CType(sender.ComboSelection.Items(i), ComboValue).RealValue = recs(0).Index.ToString Then
                sender.ComboSelection.SelectedIndex = i
                Exit For
            End If
        Next
        Dim sender_index As Integer = sender.MyIndex
        For i As Integer = 1 To recs.Length - 1
            For Each c As Control In Me.TabControl1.TabPages(0).Controls
                ' The check compares the full type name, so it depends on the namespace staying
                ' BelmeTix.
                If c.GetType.ToString = "BelmeTix.UField" Then
                    Dim uf As UField = c
                    If uf.MyIndex > sender_index Then
                        sender_index += 1
                        Dim Selected As Boolean = False
                        For j As Integer = 1 To uf.ComboSelection.Items.Count - 1
                            If CType(uf.ComboSelection.Items(j), ComboValue).RealValue = recs(i).Index.ToString Then
                                uf.ComboSelection.SelectedIndex = j
                                Selected = True
                                Exit For
                            End If
                        Next
                        If Selected Then Exit For
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Turns the entered texts into a string of foreign record indexes, one slot per text, with
    ''' "xxxx" for each text that has no record. Texts without a record are written into free
    ''' records, and the table is saved when any were written.
    ''' </summary>
    Private Function ResolveForeignRecords(ByVal vals() As String) As String
        Dim s As String = ""
        Dim r As Record = Nothing

        Dim i As Integer
        Dim nvals As Integer = 0
        Dim aux_nr As Integer = 0
        Dim rec() As Integer 'Matriz donde guardar los indices finales. No puede ser mayor que el número de valores introducidos
        Dim nrec As Integer = 0 'Número de índices conocidos
        Dim new_irec() As Integer 'Indices de los valores que no se pueden resolver por que no existen en la tabla
        Dim nnew As Integer = 0 'Número de indices del vector new_irec
        Dim free_rec() As Integer
        Dim nfree_rec As Integer = 0
        'Verificación inicial de vector, eliminando los blancos posteriores
        For i = 0 To vals.Length - 1
            If vals(i) = "" Then
                Dim nothing_left As Boolean = True
                For j As Integer = i + 1 To vals.Length - 1
                    If vals(j) <> "" Then
                        nothing_left = False
                        Exit For
                    End If
                Next
                If nothing_left Then Exit For
                vals(i) = " "
                aux_nr += 1
            Else
                aux_nr += 1
            End If
        Next
        'Mirar todos los recods de indice
        For i = 0 To aux_nr - 1
            ' For example, the second of three texts reports CInt(1 / 3 * 100 + 0.5) = 34.
            Dim pct As Integer = CInt(i / aux_nr * 100 + 0.5)
            If pct > 100 Then pct = 100
            RaiseEvent SaveProgress(pct)
            Dim found As Boolean = False
            Dim first_free As Integer = -1
            ' Records whose value is "NULL" are free and never match; a match compares only the
            ' part before the first ";".
            For Each r In m_Tables(m_Field.ForeignTable).Records
                If r.Value <> "NULL" Then
                    If r.Value.Split(";")(0) = vals(i) Then
                        found = True
                        Exit For
                    End If
                Else
                    If first_free < 0 Then first_free = r.Index
                End If
            Next
            If found Then
                s &= r.Index.ToString.PadLeft(m_Field.FieldSize, "0")
                ReDim Preserve rec(nrec)
                rec(nrec) = r.Index
                nrec += 1
            Else
                ReDim Preserve new_irec(nnew)
                ' Position i is kept so that its "xxxx" marker can be replaced later.
                new_irec(nnew) = i
                nnew += 1
                s &= "xxxx"
            End If
        Next

        If nnew > 0 Then
            'Necesitamos saber si hay "recortes", es decir, sobran elementos. Figuran con value=0 y son en el único campo que no puede ser directamente editado por el usuario
            'Incluimos tambien a los elementos de la tabla que no están asignados y aun no han sido marcados como libres "NULL"
            Dim diff_r(m_Tables(m_Field.ForeignTable).Records.Count - 1) As Integer 'Como copia temporal, en esta array marcaremos los valores más actualizados
            'First, Add from the db
            Dim free As Integer = Table.Orphans(m_Tables(m_Field.ForeignTable).IDDatabase, m_Tables(0).IDScale, m_Tables(m_Field.ForeignTable), diff_r)

            ' Uses from the previous stored value are removed, 4 characters per slot; a record
            ' that drops to zero counts as free.
            If Not m_Value Is Nothing Then
                For i = 0 To (m_Value.Length \ 4) - 1
                    Dim ir As Integer = Integer.Parse(m_Value.Substring(i * 4, 4))
                    diff_r(ir) -= 1
                    If diff_r(ir) = 0 Then free += 1
                Next
            End If

            ' Uses from the texts that did resolve are added back, so a record that is still
            ' referenced is not freed.
            If nrec > 0 Then
                For i = 0 To nrec - 1
                    diff_r(rec(i)) += 1
                    If diff_r(rec(i)) = 1 Then free -= 1
                Next
            End If

            ' free_rec starts with the records already marked "NULL".
            For i = 0 To m_Tables(m_Field.ForeignTable).Records.Count - 1
                If m_Tables(m_Field.ForeignTable).Records(i).Value = "NULL" Then
                    ReDim Preserve free_rec(nfree_rec)
                    free_rec(nfree_rec) = i
                    nfree_rec += 1
                End If
            Next


            ' New texts fit when the NULL records plus the unused ones cover them. Only when the
            ' NULL records alone are too few are the unused ones set to "NULL" and added.
            If nfree_rec + free >= nnew Then
                'Podemos cambiar directamente todos los valores de los vectores new_irec que no coinciden con el valor de rec.
                If nfree_rec < nnew Then 'Necesitamor liberar algunas fichas
                    For i = 0 To diff_r.Length - 1
                        If diff_r(i) = 0 AndAlso m_Tables(m_Field.ForeignTable).Records(i).Value <> "NULL" Then
                            m_Tables(m_Field.ForeignTable).Records(i).Value = "NULL"
                            ReDim Preserve free_rec(nfree_rec)
                            free_rec(nfree_rec) = i
                            nfree_rec += 1
                        End If
                    Next
                End If
                ' Sorting puts the appended indexes in order, so new texts take the lowest free
                ' records first.
                Array.Sort(free_rec)
                For i = 0 To nnew - 1
                    ' The new text is stored with a trailing ";", and its record index is spliced
                    ' into slot new_irec(i) in place of "xxxx". With FieldSize 4 and new_irec(i) =
                    ' 1, characters 4 to 7 are replaced.
                    m_Tables(m_Field.ForeignTable).Records(free_rec(i)).Value = vals(new_irec(i)) & ";"
                    nvals += 1
                    Dim ss As String = free_rec(i).ToString
                    ss = ss.PadLeft(m_Field.FieldSize, "0")
                    Dim aux_s As String = s.Substring(0, new_irec(i) * 4)
                    aux_s &= ss
                    If (new_irec(i) + 1) * 4 < s.Length Then
                        aux_s &= s.Substring((new_irec(i) + 1) * 4)
                    End If
                    s = aux_s
                Next
            Else
                ' When records run short nothing is written, the markers stay in the result, and
                ' the user sees the error naming the field.
                RaiseEvent SaveProgress(100)
                System.Threading.Thread.Sleep(100)
                RaiseEvent SaveProgress(-1)
                MessageBox.Show(String.Format(FMain.Dictionary.GetText("TXT_FKSAVE_ERROR", DTXT_FKSAVE_ERROR), m_Field.Name), Dallaza.Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End If
        If nvals > 0 Then
            RaiseEvent SaveProgress(100)
            System.Threading.Thread.Sleep(100)
            ' The table's own progress is forwarded as SaveProgress while it saves. Finally
            ' removes the handler even if Save throws, so it is not attached twice on the next
            ' save.
            AddHandler m_Tables(m_Field.ForeignTable).OnProgress, AddressOf Me.SaveForeginTableProgress
            Try
                m_Tables(m_Field.ForeignTable).Save()
            Finally
                RemoveHandler m_Tables(m_Field.ForeignTable).OnProgress, AddressOf Me.SaveForeginTableProgress
            End Try
        End If
        RaiseEvent SaveProgress(-1)

        Return s

    End Function

    Private Sub SaveForeginTableProgress(ByVal index As Integer, ByVal total As Integer)
        ' Converts the table's save position into a rounded percentage; index 2 of 3 gives
        ' CInt(67.17) = 67, and values above 100 are capped.
        Dim pct As Integer = CInt(index / total * 100 + 0.5)
        If pct > 100 Then pct = 100
        RaiseEvent SaveProgress(pct)

    End Sub
End Class
