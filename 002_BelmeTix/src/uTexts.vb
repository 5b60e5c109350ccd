' Shows a fixed number of editable lines and makes them behave like one flowing text; each line is
' a Courier New TextBox capped at a set number of characters, beside a numbered label. The
' constructor stores the line count and the line width before LoadControls builds the rows, since
' both the layout and the handlers depend on them. Key handlers find their row from the index kept
' in each box's Tag and move text across the shared m_Texts array. Typing into a full line pushes
' its overflow down, Enter splits a line, Backspace at a line start and Delete at a line end pull
' text up, and Up and Down keep the column.
Imports System.Drawing.Graphics
Imports System.Drawing.Drawing2D


Public Class UTexts

    Private m_NumLines As Integer
    Private m_MaxCharsPerLine As Integer
    ''' <summary>
    ''' One box per line in display order; each box's position in this array equals the index kept
    ''' in its Tag.
    ''' </summary>
    Private m_Texts() As TextBox

    Public Sub New(ByVal numlines As Integer, ByVal charsperline As Integer)
        InitializeComponent()
        m_NumLines = numlines
        m_MaxCharsPerLine = charsperline
        Me.LoadControls()
    End Sub

    ' measure width of a character
    Private Function CharacterWidth(ByVal grph As Graphics, _
                                        ByVal font As Font) As Integer
        Dim substr As String = "A"

        Dim arCharRanges(0 To 0) As CharacterRange
        arCharRanges(0) = New CharacterRange(0, substr.Length)
        Dim sfmt As New StringFormat
        sfmt.SetMeasurableCharacterRanges(arCharRanges)
        sfmt.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

        Dim size As SizeF = grph.MeasureString(substr, font, New PointF(0.0F, 0.0F), sfmt)
        Dim layoutrect As New RectangleF(0.0F, 0.0F, size.Width, font.GetHeight(grph))
        Dim measurerec As RectangleF = grph.MeasureCharacterRanges(substr, font, layoutrect, sfmt)(0).GetBounds(grph)

        sfmt.Dispose()
        Return measurerec.Width
    End Function

    Private Sub LoadControls()

        ReDim m_Texts(m_NumLines - 1)
        Dim height As Integer = 0
        ' CInt rounds rather than truncates. For 40 lines, Log10 is 1.60, which rounds to 2,
        ' so digits is 3.
        Dim digits As Integer = CInt(Math.Log10(Math.Max(m_NumLines, 1))) + 1

        For i As Integer = 0 To m_NumLines - 1

            ' create label
            Dim lab As New Label
            lab.Font = New Font("Courier New", 12)
            lab.BorderStyle = BorderStyle.None
            lab.Text = (i + 1).ToString
            lab.Location = New Point(0, height)
            Dim wd As Integer
            Using g As Graphics = lab.CreateGraphics
                wd = CharacterWidth(g, lab.Font)
            End Using
            lab.AutoSize = False
            ' The label is one character wider than the largest line number, and the box starts
            ' one character further on: with digits 3 and a 10-pixel character, the label is 40
            ' pixels wide and the box sits at x 50.
            lab.Width = wd * (digits + 1)
            pnlTexts.Controls.Add(lab)

            m_Texts(i) = New TextBox
            m_Texts(i).MaxLength = m_MaxCharsPerLine
            m_Texts(i).Font = New Font("Courier New", 12)
            m_Texts(i).BorderStyle = BorderStyle.None
            Dim charwidth As Integer
            Using g As Graphics = m_Texts(i).CreateGraphics
                charwidth = CharacterWidth(g, m_Texts(i).Font)
            End Using
            ' Leaves half a character of margin after a full line: 20 characters of width 10 give
            ' 205 pixels.
            m_Texts(i).Width = charwidth * m_MaxCharsPerLine + (charwidth \ 2)
            ' The shared key handlers use this row index to tell which line raised the event.
            m_Texts(i).Tag = i
            AddHandler m_Texts(i).KeyPress, AddressOf TextKeyPress
            AddHandler m_Texts(i).KeyDown, AddressOf TextKeyDown
            m_Texts(i).ContextMenu = TextContextMenu(m_Texts(i))

            m_Texts(i).Location = New Point(wd * (digits + 2), height)

            pnlTexts.Controls.Add(m_Texts(i))
            height += m_Texts(i).Size.Height + 1
        Next
    End Sub

    ''' <summary>
    ''' Every menu item keeps its target box in Tag, so one set of handlers serves all lines.
    ''' </summary>
    Private Function TextContextMenu(ByVal txt As TextBox) As ContextMenu
        Dim cm As New ContextMenu
        Dim mi As MenuItem

        mi = cm.MenuItems.Add("Cut")
        mi.Tag = txt
        AddHandler mi.Click, AddressOf TextMenuItemCut

        mi = cm.MenuItems.Add("Copy")
        mi.Tag = txt
        AddHandler mi.Click, AddressOf TextMenuItemCopy

        mi = cm.MenuItems.Add("Paste")
        mi.Tag = txt
        AddHandler mi.Click, AddressOf TextMenuItemPaste

        Return cm
    End Function

    ''' <summary>
    ''' Copies the selection as text, then replaces it with nothing; with no selection, neither the
    ''' clipboard nor the box changes.
    ''' </summary>
    Private Sub TextMenuItemCut(ByVal sender As Object, ByVal e As EventArgs)
        Dim txt As TextBox = sender.Tag
        If txt.SelectedText <> "" Then
            Dim txtsel As String = txt.SelectedText
            Clipboard.SetData(DataFormats.Text, txtsel)
            txt.SelectedText = ""
        End If
    End Sub

    Private Sub TextMenuItemCopy(ByVal sender As Object, ByVal e As EventArgs)
        Dim txt As TextBox = sender.Tag
        If txt.SelectedText <> "" Then
            Dim txtsel As String = txt.SelectedText
            Clipboard.SetData(DataFormats.Text, txtsel)
        End If
    End Sub

    ''' <summary>
    ''' When the clipboard holds no text, GetData gives Nothing, which VB compares equal to an empty
    ''' string, so nothing happens. Otherwise the selection is removed first so its room counts as
    ''' free, and the pasted text is cut to the space left: with MaxLength 20 and 15 characters
    ''' remaining, an 8-character clip inserts only its first 5 at the caret. Pasted text never
    ''' flows on to the next line.
    ''' </summary>
    Private Sub TextMenuItemPaste(ByVal sender As Object, ByVal e As EventArgs)
        Dim txt As TextBox = sender.Tag
        Dim strtopaste As String = Clipboard.GetData(DataFormats.Text)
        If strtopaste <> "" Then
            Dim selstart As Integer = txt.SelectionStart
            txt.SelectedText = ""
            Dim startstr As String = txt.Text
            Dim freelen As Integer = Math.Max(txt.MaxLength - startstr.Length, 0)
            If strtopaste.Length > freelen Then
                strtopaste = strtopaste.Substring(0, freelen)
            End If
            Dim newstr As String = startstr.Substring(0, selstart) + strtopaste
            If startstr.Length >= selstart Then
                newstr += startstr.Substring(selstart)
            End If
            ' MaxLength does not limit text assigned in code, so only the truncation above keeps
            ' the line within its width.
            txt.Text = newstr
        End If
    End Sub


    Private Sub TextKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        Dim txt As TextBox = sender
        Dim index As Integer = txt.Tag

        If e.KeyChar = Chr(13) Then
            ' ENTER
            If index < m_NumLines - 1 Then
                ' check if the current text box has a valid selection and the cursor position is inside the nonblank part of the text
                If txt.SelectedText = "" AndAlso txt.SelectionStart < txt.Text.Length Then
                    ' if the current cursor position is inside the nonblank part of the text
                    ' insert a newline at the current cursor position
                    Dim firstpart As String = txt.Text.Substring(0, txt.SelectionStart)
                    ' The tail from the caret onward becomes the start of the next line.
                    ' MoveTextsRight refuses, leaving everything unchanged, when the lines below
                    ' lack room for the whole tail.
                    Dim secondpart As String = txt.Text.Substring(txt.SelectionStart)
                    If MoveTextsRight(index + 1, True, secondpart) Then
                        txt.Text = firstpart
                        m_Texts(index + 1).Focus()
                        m_Texts(index + 1).SelectionStart = 0
                        m_Texts(index + 1).SelectionLength = 0
                    End If
                Else
                    m_Texts(index + 1).Focus()
                End If
            End If
        ElseIf Char.IsLetterOrDigit(e.KeyChar) OrElse e.KeyChar >= Chr(32) Then
            ' PRINTABLE
            If txt.SelectedText = "" Then
                ' if the textbox is full and the text position is at the end of the text, set the
                ' focus to the next textbox
                Dim atstart As Boolean = False
                ' With the caret at the end of a full line on any row but the last, typing
                ' continues at the start of the next line; atstart records that the character must
                ' then be inserted by code, because the key event belongs to the previous box.
                If index < m_NumLines - 1 AndAlso txt.SelectionStart = txt.MaxLength Then
                    index = index + 1
                    m_Texts(index).Focus()
                    m_Texts(index).SelectionStart = 0
                    m_Texts(index).SelectionLength = 0
                    atstart = True
                End If
                ' A full target line needs room made first. With atstart, MoveTextsRight inserts
                ' the character itself; without it, it only moves the last character down a line
                ' so the box's own handling of the key has space. Example with width 5: typing X
                ' at caret 2 in "abcde" moves "e" down and leaves "abXcd".
                If index < m_NumLines - 1 AndAlso m_Texts(index).Text.Length = m_Texts(index).MaxLength Then
                    ' if the textbox currently contains a string, insert the char and shitf the
                    ' rightmost char to the next textbox
                    If MoveTextsRight(index, atstart, e.KeyChar) AndAlso atstart Then
                        m_Texts(index).SelectionStart = 1
                        m_Texts(index).SelectionLength = 0
                    End If
                ElseIf atstart AndAlso m_Texts(index).Text.Length < m_Texts(index).MaxLength Then
                    ' The next line still has room, so the character is simply put in front and
                    ' the caret placed after it.
                    m_Texts(index).Text = e.KeyChar + m_Texts(index).Text
                    m_Texts(index).SelectionStart = 1
                    m_Texts(index).SelectionLength = 0
                End If
            End If
        Else

            ' BACKSPACE
            If e.KeyChar = Chr(8) Then
                ' Backspace at the very start of a line joins it to the previous line, but only
                ' when that line is not full.
                If txt.SelectedText = "" AndAlso index > 0 AndAlso txt.SelectionStart = 0 AndAlso m_Texts(index - 1).Text.Length < m_Texts(index - 1).MaxLength Then
                    MoveTextsLeft(index)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' With inscar True, strtoinsert goes in front of line from, and the free space from that line
    ''' onward must hold all of it; with inscar False, the lines after from need only one free
    ''' character. Overflow then ripples down: with width 5, lines "abcde", "fghij" and "klm" with
    ''' "X" inserted become "Xabcd", "efghi" and "jklm". Returns False, changing nothing, when the
    ''' space check fails.
    ''' </summary>
    Private Function MoveTextsRight(ByVal from As Integer, ByVal inscar As Boolean, ByVal strtoinsert As String) As Boolean
        ' return false if it is not possible to move right, and no change occured
        Dim ret As Boolean = False
        Dim index As Integer
        If inscar Then
            index = from
        Else
            index = from + 1
        End If

        ' check if it is possible to move right
        Dim available As Integer = 0
        For i As Integer = index To m_NumLines - 1
            available += (m_Texts(i).MaxLength - m_Texts(i).Text.Length)
        Next
        If (Not inscar AndAlso available > 0) OrElse (inscar AndAlso available >= strtoinsert.Length) Then
            ret = True
        End If

        If ret Then
            ' move the text
            Dim txt As TextBox = m_Texts(from)
            If inscar Then
                txt.Text = strtoinsert + txt.Text
            End If
            ' Reassigning Text moves the caret, so its position is saved here and restored at the
            ' end.
            Dim selstart = txt.SelectionStart

            Dim toshift As String = ""
            ' With inscar False, a full line gives up its last character; a line shorter than
            ' MaxLength yields an empty toshift, and the loop below leaves the next line as it
            ' was.
            If txt.Text.Length > txt.MaxLength Then
                toshift = txt.Text.Substring(txt.MaxLength)
                txt.Text = txt.Text.Substring(0, txt.MaxLength)
            ElseIf txt.Text.Length = txt.MaxLength Then
                toshift = txt.Text.Substring(txt.Text.Length - 1, 1)
                txt.Text = txt.Text.Substring(0, txt.MaxLength - 1)
            End If
            For i As Integer = from + 1 To m_NumLines - 1
                If m_Texts(i).Text.Length + toshift.Length <= m_Texts(i).MaxLength Then
                    m_Texts(i).Text = toshift + m_Texts(i).Text
                    Exit For
                Else
                    Dim total As String = toshift + m_Texts(i).Text
                    toshift = total.Substring(m_Texts(i).MaxLength)
                    m_Texts(i).Text = total.Substring(0, m_Texts(i).MaxLength)
                End If
            Next
            txt.SelectionStart = selstart
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Pulls as much of line from as fits onto the end of line from - 1 and puts the caret at the
    ''' join. If the whole line fits, every later line moves up one and the last is cleared, like
    ''' removing a line break; otherwise the rest stays: with width 5, "ab" and "cdefg" become
    ''' "abcde" and "fg". from must be at least 1, which both callers ensure.
    ''' </summary>
    Private Sub MoveTextsLeft(ByVal from As Integer)
        Dim txt As TextBox = m_Texts(from)
        Dim previoussel As Integer = m_Texts(from - 1).Text.Length
        Dim available As Integer = m_Texts(from - 1).MaxLength - m_Texts(from - 1).Text.Length
        Dim tocopy As String
        Dim toleave As String
        If txt.Text.Length <= available Then
            tocopy = txt.Text
            toleave = ""
        Else
            tocopy = txt.Text.Substring(0, available)
            toleave = txt.Text.Substring(available)
        End If
        m_Texts(from - 1).Text += tocopy
        m_Texts(from).Text = toleave
        If toleave = "" Then
            ' shift all texts left
            For i As Integer = from To m_NumLines - 2
                m_Texts(i).Text = m_Texts(i + 1).Text
            Next
            m_Texts(m_NumLines - 1).Text = ""
        End If
        m_Texts(from - 1).Focus()
        m_Texts(from - 1).SelectionStart = previoussel
        m_Texts(from - 1).SelectionLength = 0
    End Sub

    Private Sub TextKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim txt As TextBox = sender
        Dim index As Integer = txt.Tag
        ' Saved before focus moves so the caret column can be carried to the new line.
        Dim previoussel As Integer = m_Texts(index).SelectionStart
        Dim nextindex As Integer = -1
        Select Case e.KeyCode
            Case Keys.Up
                ' focus to previous text
                If index > 0 Then
                    m_Texts(index - 1).Focus()
                    nextindex = index - 1
                Else
                    ' On the first or last line, the arrow key is swallowed instead of reaching
                    ' the box.
                    e.SuppressKeyPress = True
                End If
            Case Keys.Down
                ' focus to next text
                If index < m_NumLines - 1 Then
                    m_Texts(index + 1).Focus()
                    nextindex = index + 1
                Else
                    e.SuppressKeyPress = True
                End If
            Case Keys.Delete
                ' verifiy the next char of the text is empty
                ' remove the first char from the next text
                If txt.SelectedText = "" AndAlso txt.SelectionStart = txt.Text.Length AndAlso index < m_NumLines - 1 Then
                    MoveTextsLeft(index + 1)
                    e.Handled = True
                End If
        End Select
        If nextindex >= 0 Then
            ' try to restore the cursor position
            If m_Texts(nextindex).Text.Length >= previoussel Then
                m_Texts(nextindex).SelectionStart = previoussel
            Else
                m_Texts(nextindex).SelectionStart = m_Texts(nextindex).Text.Length
            End If
            m_Texts(nextindex).SelectionLength = 0
        End If
    End Sub


    ''' <summary>
    ''' Returns a new array holding the line texts in row order.
    ''' </summary>
    Public Function Value() As String()
        Dim txt(m_NumLines - 1) As String

        For i As Integer = 0 To m_NumLines - 1
            txt(i) = m_Texts(i).Text
        Next

        Return txt
    End Function

    ''' <summary>
    ''' The index is not checked here, so one outside 0 to m_NumLines - 1 raises the array's
    ''' exception, whereas TextBackColor and TextMakeVisible ignore it.
    ''' </summary>
    Default Public Property TextValue(ByVal index As Integer) As String
        Get
            Return m_Texts(index).Text
        End Get
        Set(ByVal value As String)
            m_Texts(index).Text = value
        End Set
    End Property

    Public Sub TextsBackColor(ByVal color As Color)
        For i As Integer = 0 To m_Texts.Length - 1
            m_Texts(i).BackColor = color
        Next
    End Sub

    Public Sub TextBackColor(ByVal index As Integer, ByVal color As Color)
        If index >= 0 AndAlso index < m_Texts.Length Then
            m_Texts(index).BackColor = color
        End If
    End Sub

    Public Sub TextMakeVisible(ByVal index As Integer)
        If index >= 0 AndAlso index < m_Texts.Length Then
            ' Scrolls the panel holding the rows until the chosen line is in view.
            pnlTexts.ScrollControlIntoView(m_Texts(index))
        End If
    End Sub

End Class
