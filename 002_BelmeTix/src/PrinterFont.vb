' Loads a fixed-size dot-matrix font from an XML file and draws its characters pixel by pixel onto
' a Graphics surface. The constructor reads the file at once. FontLoadSuccessfull becomes True
' only when at least one character bitmap was parsed; otherwise the name, size and character list
' stay unset. GetChar looks a character up by code. DrawCharacter paints a glyph, a one-pixel dot
' column or an outline box, and moves the caller's x position on, so that repeated calls lay out a
' line of text.
Imports System.IO
Imports System.Xml

Public Class PrinterFont
    ''' <summary>
    ''' One glyph. car holds its dots as car(x, y), where 1 means an inked pixel. underline, reverse
    ''' and isdot are drawing options read by DrawCharacter, which treats code -1 as a marker, and
    ''' GetChar returns code -2 when nothing matches.
    ''' </summary>
    Public Structure Character
        Public isvalid As Boolean
        Public code As Integer
        Public car As Integer(,)
        Public underline As Boolean
        Public reverse As Boolean
        Public isdot As Boolean
    End Structure

    Private mXmlFile As String
    Private mName As String
    Private mWidth As Integer
    Private mHeight As Integer
    Private mCharacters() As Character
    Private mFontLoadSuccessfull As Boolean

    Public Property Name() As String
        Get
            Name = mName
        End Get
        Set(ByVal aValue As String)
            mName = aValue
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Width = mWidth
        End Get
        Set(ByVal aValue As Integer)
            mWidth = aValue
        End Set
    End Property

    Public Property Height() As Integer
        Get
            Height = mHeight
        End Get
        Set(ByVal aValue As Integer)
            mHeight = aValue
        End Set
    End Property

    Public Property Characters() As Character()
        Get
            Characters = mCharacters
        End Get
        Set(ByVal aValue() As Character)
            mCharacters = aValue
        End Set
    End Property

    Public ReadOnly Property FontLoadSuccessfull() As Boolean
        Get
            FontLoadSuccessfull = mFontLoadSuccessfull
        End Get
    End Property

    Public Sub New(ByVal file_name As String)
        mXmlFile = file_name
        LoadFont()
    End Sub

    Private Sub LoadFont()
        Dim xmlDoc As XmlDocument
        Dim xmlChild As XmlNode
        Dim xmlChar As XmlNode

        Dim fName As String
        Dim fWidth As String
        Dim fHeight As String
        Dim fChars() As Character

        ' A missing file leaves FontLoadSuccessfull at its default False and raises no exception.
        If Not File.Exists(mXmlFile) Then Exit Sub
        xmlDoc = New XmlDocument()
        Try
            xmlDoc.Load(mXmlFile)
        Catch ex As Exception
            mFontLoadSuccessfull = False
            Exit Sub
        End Try

        fName = ""
        fWidth = ""
        fHeight = ""
        fChars = Nothing
        ' Only the children of the document's root element are read.
        For Each xmlChild In xmlDoc.DocumentElement
            ' Element names are matched case-insensitively. WIDTH and HEIGHT must come before
            ' CHARACTERS, because the DOTS parsing below converts them with CInt, and CInt of an
            ' empty string throws.
            Select Case xmlChild.Name.ToUpper(Globalization.CultureInfo.InvariantCulture) 'get the font name
                Case "NAME"
                    fName = xmlChild.InnerText
                Case "WIDTH"
                    fWidth = xmlChild.InnerText
                Case "HEIGHT"
                    fHeight = xmlChild.InnerText
                Case "CHARACTERS"
                    For cNode As Integer = 0 To xmlChild.ChildNodes.Count - 1
                        ' Character is a structure, so each child node starts from a fresh value
                        ' with code 0 and no dots.
                        Dim aCharacter As New Character
                        For Each xmlChar In xmlChild.ChildNodes(cNode)
                            Select Case xmlChar.Name.ToUpper(Globalization.CultureInfo.InvariantCulture)
                                Case "CODE"
                                    ' Codes are hexadecimal text, e.g. "41" becomes 65.
                                    aCharacter.code = CInt("&H" & xmlChar.InnerText)
                                Case "DOTS"
                                    Dim tempDots() As String
                                    ' Dots are a comma-separated list in row-major order: with
                                    ' width 5, item 7 lands at x = 7 Mod 5 = 2, y = 7 \ 5 = 1.
                                    tempDots = xmlChar.InnerText.Split(","c)
                                    ReDim aCharacter.car(CInt(fWidth) - 1, CInt(fHeight) - 1)
                                    For i As Integer = 0 To tempDots.Length - 1
                                        Dim x As Integer = i Mod CInt(fWidth)
                                        Dim y As Integer = i \ CInt(fWidth)
                                        aCharacter.car(x, y) = CInt(tempDots(i))
                                    Next
                                    ' The array grows to the node's position and stores a copy of
                                    ' the structure at this point, so CODE must come before DOTS
                                    ' in a character node to be kept. A node without DOTS adds
                                    ' nothing, and a later node leaves that slot as a default
                                    ' Character.
                                    ReDim Preserve fChars(cNode)
                                    fChars(cNode) = aCharacter
                            End Select
                        Next
                    Next
            End Select
        Next
        ' The font's properties are replaced only when some character was read, so a file without
        ' characters leaves the object empty and marked not loaded.
        If fChars IsNot Nothing AndAlso fChars.Length > 0 Then
            mName = fName
            mWidth = CInt(fWidth)
            mHeight = CInt(fHeight)
            mCharacters = fChars
            mFontLoadSuccessfull = True
        End If

        Return

    End Sub

    ''' <summary>
    ''' Returns the first character whose code matches, or a Character with code -2 when the font is
    ''' empty or has no such code.
    ''' </summary>
    Public Function GetChar(ByVal code As Integer) As Character
        Dim car As Character
        car.code = -2
        If mCharacters Is Nothing Then Return car
        For i As Integer = 0 To mCharacters.Length - 1
            If (mCharacters(i).code = code) Then
                car = mCharacters(i)
                Exit For
            End If
        Next i
        Return car
    End Function

    ''' <summary>
    ''' Draws one cell with its top-left corner at (pix_x, pix_y) and moves pix_x right by the width
    ''' used. Code -1 draws nothing and leaves pix_x unchanged.
    ''' </summary>
    Public Sub DrawCharacter(ByVal grph As Graphics, ByVal car As Character, ByRef pix_x As Integer, ByRef pix_y As Integer, ByVal gap As Integer)
        Dim i, j As Integer
        If car.code = -1 Then
            Exit Sub
        End If
        Dim charFound As Boolean = False
        Dim pn, pn_v As Brush

        Dim CharIndex As Integer
        ' Only the code is taken from car; the dots come from the font's own entry, found by
        ' index.
        If car.code >= 0 AndAlso mCharacters IsNot Nothing Then
            For CharIndex = 0 To mCharacters.Length - 1
                If (mCharacters(CharIndex).code = car.code) Then
                    charFound = True
                    Exit For
                End If
            Next CharIndex
        End If

        ' reverse swaps ink and background, giving white dots on black.
        pn = CType((IIf(car.reverse, Brushes.White, Brushes.Black)), Brush)
        pn_v = CType((IIf(car.reverse, Brushes.Black, Brushes.White)), Brush)

        If charFound Then
            ' Columns past mWidth form the gap and are filled with background, except in the
            ' underline row. With width 5 and gap 1, six columns are painted and pix_x advances by
            ' 6.
            For i = 0 To mWidth - 1 + gap
                For j = 0 To mHeight - 1
                    Dim _x As Integer = pix_x + i
                    Dim _y As Integer = pix_y + j
                    Dim active As Boolean
                    If i < mWidth Then
                        active = mCharacters(CharIndex).car(i, j) = 1 OrElse (car.underline AndAlso j = mHeight - 1)
                    Else
                        active = car.underline AndAlso j = mHeight - 1
                    End If
                    If active Then
                        grph.FillRectangle(pn, _x, _y, 1, 1)
                    Else
                        grph.FillRectangle(pn_v, _x, _y, 1, 1)
                    End If
                Next
            Next
            pix_x += mWidth + gap
        ElseIf car.isdot Then
            For j = 0 To mHeight - 1
                Dim _x As Integer = pix_x
                Dim _y As Integer = pix_y + j
                If car.underline AndAlso j = mHeight - 1 Then
                    grph.FillRectangle(pn, _x, _y, 1, 1)
                Else
                    grph.FillRectangle(pn_v, _x, _y, 1, 1)
                End If
            Next
            pix_x += 1
        Else
            ' An unknown code is shown as an outline box the size of a glyph, and pix_x still
            ' advances by width plus gap.
            grph.DrawRectangle(Pens.Black, pix_x, pix_y, mWidth, mHeight)
            pix_x += mWidth + gap
        End If
    End Sub
End Class
