' Lets the user map each name of a first list to at most one name of a second list, either
' archives (when the table name is empty) or the fields of one archive. The constructor builds the
' link array and pre-links names that are equal after trimming and upper-casing. Load fills both
' list boxes in array order, so a list box index equals an array index, and then sets the
' captions. The buttons edit the link array, the picture box draws it as arrows, and the left list
' colours each row by its link state. After the dialog closes, callers read Ok and Links.
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Compare present archive names with the new ones
''' </summary>
Public Class FArcsCompare
    Inherits Dallaza.FormSimpleDialog

    '''''AUXILIARY STRINGS
    Private Const DTXT_CHECK_ARCNAMES As String = "Check archives"
    ''' <summary>
    ''' The {0} placeholder is filled with mTable by String.Format in LoadLanguage; each constant
    ''' here goes to FMain.Dictionary.GetText next to its key.
    ''' </summary>
    Private Const DTXT_CHECK_ARCFIELDS As String = "Check archive '{0}' fields"
    Private Const DTXT_PRESENT_ARC As String = "Present archives"
    Private Const DTXT_PRESENT_ARCFLDS As String = "Present fields"
    Private Const DTXT_NEW_ARC As String = "New archives"
    Private Const DTXT_NEW_ARCFLDS As String = "New fields"
    Private Const DTXT_NO_ARCLINK As String = "Non linked archive"
    Private Const DTXT_NO_FLDLINK As String = "Non linked field"
    Private Const DTXT_CHECKARCS_TITLE As String = "Compare the present archive names with the new archive names and link them as desired." & _
        "The data of an archive will be copied to the linked one." & _
        "If an archive has no link will be empty."
    Private Const DTXT_CHECKFLDS_TITLE As String = "Compare the present field names with the new field names and link them as desired." & _
        "If a left field has no link the data related to that field could be lost"
    Private Const DTXT_LINK_HELP As String = "To Link: Choose an element on the left and one on the right and press Link"
    Private Const DTXT_UNLINK_HELP As String = "To Unlink: Choose an element on the left and press Unlink"
    Private Const DTXT_LINKALL_HELP As String = "Links every element on the left with the element on the same line on the right"
    Private Const DTXT_UNLINKALL_HELP As String = "Unlinks all the elements"
    Private Const DTXT_NEXT As String = "Next >"
    Private Const DTXT_CANCEL As String = "&Cancel"
    Private Const DTXT_LINK As String = "Link"
    Private Const DTXT_UNLINK As String = "Unlink"
    Private Const DTXT_LINKALL As String = "Link all"
    Private Const DTXT_UNLINKALL As String = "Unlink all"

    Private mList1 As String()
    Private mList2 As String()
    ''' <summary>
    ''' Holds one entry per mList1 element: the index of its linked mList2 element, or -1 for none.
    ''' Links returns this same array, not a copy.
    ''' </summary>
    Private mList1Links As Integer()
    ''' <summary>
    ''' Is True when the constructor got an empty table name, which switches every caption to
    ''' archive wording.
    ''' </summary>
    Private mForTables As Boolean
    Private mTable As String
    Private mShowCancel As Boolean
    ''' <summary>
    ''' Is set only by OnAccepted when the sender is cmdOk.
    ''' </summary>
    Private mOk As Boolean

    Public Sub New(ByVal table_name As String, ByVal list1 As String(), ByVal list2 As String(), ByVal show_cancel As Boolean)

        Call MyBase.New()

        'Llamada necesaria para el Diseñador.
        Call InitializeComponent()

        'Copia las listas
        Me.mList1 = list1
        ' Both arrays are kept by reference, so later changes by the caller are visible to this
        ' dialog.
        Me.mList2 = list2

        'Crea el array de enlaces
        Me.mList1Links = New Integer(Me.mList1.Length - 1) {}
        ' Auto-linking: " Name " and "NAME" match because of Trim and the invariant-culture
        ' ToUpper. The first matching j wins: if list2 has "a" at 1 and "A" at 3, the link is 1.
        ' An empty list1 gives a zero-length link array.
        For i As Integer = 0 To Me.mList1.Length - 1
            Me.mList1Links(i) = -1
            For j As Integer = 0 To Me.mList2.Length - 1
                If Me.mList1(i).ToUpper(Globalization.CultureInfo.InvariantCulture).Trim = Me.mList2(j).ToUpper(Globalization.CultureInfo.InvariantCulture).Trim Then
                    Me.mList1Links(i) = j
                    Exit For
                End If
            Next
        Next

        'Modo de fichero observado
        If table_name = "" Then
            Me.mForTables = True
        Else
            Me.mForTables = False
            Me.mTable = table_name
        End If

        Me.mShowCancel = show_cancel
    End Sub

    Private Sub FArcsCompare_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '''CARGA INICIAL

        'Idioma
        Call Me.LoadLanguage()

        'Lista
        For i As Integer = 0 To Me.mList1.Length - 1
            ' Items must be added in array order, because painting, drawing and the link buttons
            ' all use list box indexes as mList1 and mList2 indexes.
            Me.lstOld.Items.Add(Me.mList1(i))
        Next
        For i As Integer = 0 To Me.mList2.Length - 1
            Me.lstNew.Items.Add(Me.mList2(i))
        Next
    End Sub

    ''' <summary>
    ''' Carga el idioma
    ''' </summary>
    Private Sub LoadLanguage()

        ' Title, list labels and no-link label differ by mode; the help and button texts below are
        ' shared.
        If Me.mForTables Then
            Me.Text = FMain.Dictionary.GetText("TXT_CHECK_ARCNAMES", DTXT_CHECK_ARCNAMES)
            Me.lblOld.Text = FMain.Dictionary.GetText("TXT_PRESENT_ARC", DTXT_PRESENT_ARC)
            Me.lblNew.Text = FMain.Dictionary.GetText("TXT_NEW_ARC", DTXT_NEW_ARC)
            Me.lblNoLink.Text = FMain.Dictionary.GetText("TXT_NO_ARCLINK", DTXT_NO_ARCLINK)
            Me.lblTitle.Text = FMain.Dictionary.GetText("TXT_CHECKARCS_TITLE", DTXT_CHECKARCS_TITLE)
        Else
            ' The field-mode title names the archive through the {0} placeholder.
            Dim sTit As String = String.Format(FMain.Dictionary.GetText("TXT_CHECK_ARCFIELDS", DTXT_CHECK_ARCFIELDS), Me.mTable)
            Me.Text = sTit
            Me.lblOld.Text = FMain.Dictionary.GetText("TXT_PRESENT_ARCFLDS", DTXT_PRESENT_ARCFLDS)
            Me.lblNew.Text = FMain.Dictionary.GetText("TXT_NEW_ARCFLDS", DTXT_NEW_ARCFLDS)
            Me.lblNoLink.Text = FMain.Dictionary.GetText("TXT_NO_FLDLINK", DTXT_NO_FLDLINK)
            Me.lblTitle.Text = FMain.Dictionary.GetText("TXT_CHECKFLDS_TITLE", DTXT_CHECKFLDS_TITLE)
        End If
        Me.lblLinkHelp.Text = FMain.Dictionary.GetText("TXT_LINK_HELP", DTXT_LINK_HELP)
        Me.lblUnlinkHelp.Text = FMain.Dictionary.GetText("TXT_UNLINK_HELP", DTXT_UNLINK_HELP)
        Me.lblLinkAllHelp.Text = FMain.Dictionary.GetText("TXT_LINKALL_HELP", DTXT_LINKALL_HELP)
        Me.lblUnlinkAllHelp.Text = FMain.Dictionary.GetText("TXT_UNLINKALL_HELP", DTXT_UNLINKALL_HELP)
        Me.cmdOk.Text = FMain.Dictionary.GetText("TXT_NEXT", DTXT_NEXT)
        Me.cmdCancel.Text = FMain.Dictionary.GetText("TXT_CANCEL", DTXT_CANCEL)
        Me.btnLink.Text = FMain.Dictionary.GetText("TXT_LINK", DTXT_LINK)
        Me.btnUnlink.Text = FMain.Dictionary.GetText("TXT_UNLINK", DTXT_UNLINK)
        Me.btnLinkAll.Text = FMain.Dictionary.GetText("TXT_LINKALL", DTXT_LINKALL)
        Me.btnUnlinkAll.Text = FMain.Dictionary.GetText("TXT_UNLINKALL", DTXT_UNLINKALL)

        ' Hides Cancel when the caller passed show_cancel False.
        Me.cmdCancel.Visible = Me.mShowCancel
    End Sub

    ''' <summary>
    ''' Pinta los enlaces
    ''' </summary>
    Private Sub pcbLink_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pcbLink.Paint

        ' Clears the whole box so lines from removed links disappear on each repaint.
        e.Graphics.FillRectangle(Brushes.LightGray, 0, 0, Me.pcbLink.Width, Me.pcbLink.Height)

        'Pinta las líneas
        For i As Integer = 0 To Me.mList1Links.Length - 1
            If Me.mList1Links(i) >= 0 Then
                Dim x1 As Integer = 3
                Dim x2 As Integer = Me.pcbLink.Width - 10
                ' Aims at the vertical middle of a row, taken as one font height. With a font
                ' height of 13 and i = 2, y1 = 2*13 + 13\2 = 26 + 6 = 32.
                Dim y1 As Integer = i * Me.lstOld.Font.Height + Me.lstOld.Font.Height \ 2
                Dim y2 As Integer = Me.mList1Links(i) * Me.lstNew.Font.Height + Me.lstNew.Font.Height \ 2

                e.Graphics.DrawLine(Pens.Black, x1, y1, x2, y2)

                ' Triangle 10 wide and 10 high, with its point at x2 + 10 on the target row's
                ' middle.
                Dim aPoints(2) As PointF
                aPoints(0) = New PointF(x2, y2 - 5)
                aPoints(1) = New PointF(x2 + 10, y2)
                aPoints(2) = New PointF(x2, y2 + 5)
                e.Graphics.FillPolygon(Brushes.Black, aPoints, Drawing2D.FillMode.Winding)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pinte el objeto listado
    ''' </summary>
    Private Sub lstOld_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles lstOld.DrawItem

        ' Index is -1 when there is no item to draw, which would otherwise index the link array
        ' out of range.
        If e.Index < 0 Then
            Return
        End If

        ' Colours: white means linked, red means unlinked, lime means selected and linked, magenta
        ' means selected and unlinked.
        Dim brush As Brush = Brushes.White
        If Me.mList1Links(e.Index) < 0 Then
            brush = Brushes.Red
        End If

        If Me.lstOld.SelectedIndex = e.Index Then
            If Me.mList1Links(e.Index) < 0 Then
                brush = Brushes.Magenta
            Else
                brush = Brushes.Lime
            End If
        End If

        Dim name As String = CStr(Me.lstOld.Items(e.Index))
        Dim rec As New RectangleF(e.Bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height)
        ' A new brush is made for each item in the list's fore colour and disposed right after
        ' drawing.
        Dim brText As New SolidBrush(Me.lstOld.ForeColor)

        Call e.Graphics.FillRectangle(brush, rec)
        e.Graphics.DrawString(name, e.Font, brText, rec)
        brText.Dispose()

        Call e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Cuando cambia la selección de la izquierda se repinta
    ''' </summary>
    Private Sub lstOld_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstOld.SelectedIndexChanged
        ' Row colour depends on the selection, so the owner-drawn list must repaint when the
        ' selection changes.
        Me.lstOld.Refresh()
    End Sub

    ''' <summary>
    ''' Linka los dos elementos seleccionados
    ''' </summary>
    Private Sub btnLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLink.Click
        ' Does nothing unless both sides have a selection.
        If Me.lstOld.SelectedIndex >= 0 AndAlso Me.lstNew.SelectedIndex >= 0 Then
            Me.mList1Links(Me.lstOld.SelectedIndex) = Me.lstNew.SelectedIndex

            'Borra cualquier enlace a ese elemento
            For i As Integer = 0 To Me.mList1Links.Length - 1
                ' Keeps each right element targeted by at most one left element. If left 0 and
                ' left 4 both point to right 2 and left 1 is linked to right 2, then left 0 and
                ' left 4 become -1.
                If i <> Me.lstOld.SelectedIndex AndAlso Me.mList1Links(i) = Me.lstNew.SelectedIndex Then
                    'Borra el enlace
                    Me.mList1Links(i) = -1
                End If
            Next

            Me.lstOld.Refresh()
            Me.pcbLink.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Desenlaza el elemento seleccinado
    ''' </summary>
    Private Sub btnUnlink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnlink.Click
        ' Ignored when nothing is selected or the selected element is already unlinked.
        If Me.lstOld.SelectedIndex >= 0 AndAlso Me.mList1Links(Me.lstOld.SelectedIndex) >= 0 Then
            Me.mList1Links(Me.lstOld.SelectedIndex) = -1
            Me.lstOld.Refresh()
            Me.pcbLink.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Only the cmdOk sender counts as acceptance, so Ok stays False for any other accept source.
    ''' </summary>
    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As Dallaza.FormSimpleDialog.SimpleDialogEventArgs)
        If sender Is Me.cmdOk Then
            Me.mOk = True
        End If
    End Sub

    ''' <summary>
    ''' Tells callers whether the user pressed the Next button rather than closing another way.
    ''' </summary>
    Public ReadOnly Property Ok() As Boolean
        Get
            Return Me.mOk
        End Get
    End Property

    ''' <summary>
    ''' Same array the dialog edits, so its values are final only once the dialog has closed.
    ''' </summary>
    Public ReadOnly Property Links() As Integer()
        Get
            Return Me.mList1Links
        End Get
    End Property

    ''' <summary>
    ''' Enlaza lo que puede
    ''' </summary>
    Private Sub btnLinkAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLinkAll.Click

        ' Links row to row by position. With 5 left and 3 right elements the result is [0, 1, 2,
        ' -1, -1]. Earlier links are overwritten, including name matches.
        For i As Integer = 0 To Me.mList1Links.Length - 1
            If i < Me.mList2.Length Then
                Me.mList1Links(i) = i
            Else
                Me.mList1Links(i) = -1
            End If
        Next

        Me.lstOld.Refresh()
        Me.pcbLink.Refresh()
    End Sub

    ''' <summary>
    ''' Desenlaza todo
    ''' </summary>
    Private Sub btnUnlinkAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnlinkAll.Click
        ' Sets every entry to -1 and repaints both the left list and the arrows.
        For i As Integer = 0 To Me.mList1Links.Length - 1
            Me.mList1Links(i) = -1
        Next

        Me.lstOld.Refresh()
        Me.pcbLink.Refresh()
    End Sub
End Class
