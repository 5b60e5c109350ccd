' Turns text containing embedded printer command sequences into a bitmap-style preview of a
' receipt printer's output, driven entirely by an INI description of that printer. The
' constructors read the INI file (and one optional included INI file) to get the encoding, command
' headers, resolution, paper width, column layouts and newline characters. FilterCommands then
' splits a text into command and character blocks. ParseBlocks lays those blocks out into wrapped
' lines of font glyphs, with command blocks handed to the PrinterCommand objects, which change the
' shared parsing state fields. Preview finally paints the laid-out lines, so ParseBlocks must run
' before Preview and PrintoutSize.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports Dallaza.Dictionary
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Windows.Forms

Partial Public Class Printer

    ''' <summary>
    ''' Both progress events report a percentage from 0 to 100, computed from the position of the
    ''' block or line being handled and capped at 100.
    ''' </summary>
    Public Delegate Sub ParseProgressEventHandler(ByVal ratio As Integer)
    Public Delegate Sub PreviewProgressEventHandler(ByVal ratio As Integer)

#Region "Printer Types Definitions"

    ''' <summary>
    ''' One column layout read from a "COLUMNS_&lt;n&gt;" INI section. The margin and text length
    ''' are in inches, the gap is in printer points, and Fonts holds font file names without the
    ''' ".xml" extension.
    ''' </summary>
    Public Structure SColumnsInfo
        Dim IsDefaultValue As Boolean
        Dim Columns As Integer
        Dim Fonts() As String
        Dim LeftMargin As Double
        Dim MaxTextLength As Double
        Dim CharsGap As Integer
    End Structure

    ''' <summary>
    ''' A character that ends a printed line. value is the decoded character. enabled decides
    ''' whether ParseBlocks breaks the line on it. selectable marks ones the user may switch through
    ''' ManagePrinterOptions. isset is scratch state used only inside that method.
    ''' </summary>
    Public Structure SNewLineChar
        Dim value As String
        Dim selectable As Boolean
        Dim enabled As Boolean
        Dim isset As Boolean
    End Structure

    ''' <summary>
    ''' One unit produced by FilterCommands: either a command's Execute text (iscommand True) or a
    ''' single character of the text.
    ''' </summary>
    Public Structure Block
        Dim iscommand As Boolean
        Dim value As String
    End Structure

    ''' <summary>
    ''' A command read from the COMMANDS section. Header is the decoded byte sequence that
    ''' identifies it in text, and nbytes is how many following characters belong to it as
    ''' arguments. Index is the command's position in the INI pair list and is used to find its
    ''' description.
    ''' </summary>
    Public Structure SCommand
        Dim Header As String
        Dim Execute As String
        Dim nbytes As Integer
        Dim DescriptionKey As String
        Dim Description As String
        Dim Format As String
        Dim Index As Integer
    End Structure

    ''' <summary>
    ''' A finished output line: the glyph cells it holds and the font it is drawn with, which also
    ''' gives the line's height in the preview.
    ''' </summary>
    Public Structure SPrintLine
        Dim font As PrinterFont
        Dim line() As PrinterFont.Character
    End Structure

#End Region

#Region "Member variables"

    Private mName As String
    Private mIniFile As String
    Private mFontsFolder As String
    Private mIncludedIniFile As String
    Private mDpi As Integer
    Private mPaperWidth As Double
    Private mColumns() As SColumnsInfo
    Private mNewLineChars() As SNewLineChar
    Private mCodePage As Integer
    Private mIsoCode As String
    Private mCommands As SCommand()
    Private mEncoding As Encoding
    Private mLeadByte As Integer
    ''' <summary>
    ''' Fonts loaded for the current layout. ParseBlocks clears and reloads this on every call.
    ''' </summary>
    Private mPfonts() As PrinterFont = Nothing
    ''' <summary>
    ''' Maximum line width in printer points (inches times DPI). When it is zero, CheckLine never
    ''' wraps.
    ''' </summary>
    Friend mTextPoints As Integer
    Friend mPresentColumns As Integer
    Friend mPresentFonts() As PrinterFont
    Friend mPresentFontIndex As Integer
    ''' <summary>
    ''' True while nothing printable has been added since the last line break. ParseBlocks uses it
    ''' to decide whether a trailing partial line must still be flushed.
    ''' </summary>
    Friend mStartline As Boolean
    Friend mPresentLine() As PrinterFont.Character
    ''' <summary>
    ''' mLineCars is the next free index in mPresentLine. mValidCars counts cells added to the
    ''' current line, and wrapping only happens once it is above zero.
    ''' </summary>
    Friend mLineCars As Integer
    Friend mValidCars As Integer
    Friend mNumLines As Integer
    Friend mWidth As Integer
    Friend mHeight As Integer
    Friend mPrintoutLines() As SPrintLine
    ''' <summary>
    ''' Left margin in printer points, added to every line's x position by Preview.
    ''' </summary>
    Friend mLeftpoint As Integer
    Friend mCharsGap As Integer
    Friend mUnderline As Boolean
    Friend mReverse As Boolean
    ''' <summary>
    ''' When a command sets mProcessAgain, the next block is passed as an argument to
    ''' mLastPrinterCommand rather than parsed as text.
    ''' </summary>
    Friend mProcessAgain As Boolean
    Friend mLastPrinterCommand As PrinterCommand
    ''' <summary>
    ''' Horizontal position in points on the current line. It grows by each glyph's width plus the
    ''' character gap, or by 1 for each dot.
    ''' </summary>
    Friend mPresentX As Integer

#End Region

    Public Event PreviewProgress As PreviewProgressEventHandler
    Public Event ParseProgress As ParseProgressEventHandler

    ''' <summary>
    ''' Command handlers are matched in this array's order by case-insensitive name prefix, so the
    ''' first name that prefixes the command text wins. Each handler receives this Printer so it can
    ''' change the Friend parsing fields.
    ''' </summary>
    Private mPrinterCommands() As PrinterCommand = New PrinterCommand() {New PrinterCommandFont("Font", Me), New PrinterCommandNormal("Normal", Me), New PrinterCommandReverse("Reverse", Me), New PrinterCommandUnderline("Underline", Me), New PrinterCommandNewline("Newline", Me), New PrinterCommandEnableNewLineChar("EnableNewlineChar", Me), New PrinterCommandRightDots("RightDots", Me)}

    ''' <summary>
    ''' Name that GetCodePage treats as plain ASCII (code page -1). GetGenericPrinters also uses it
    ''' to build its last entry.
    ''' </summary>
    Public Shared STANDARD_ASCII As String = "Standard ASCII"

#Region "Instantiation"

    ''' <summary>
    ''' Loads the printer from "&lt;startup&gt;\Printer\&lt;name&gt;.ini", with fonts in
    ''' "&lt;startup&gt;\Printer\Fonts". The include file must be resolved first, because every
    ''' later lookup falls back to it.
    ''' </summary>
    Public Sub New(ByVal name As String)
        mName = name
        mIniFile = Application.StartupPath + "\Printer\" + mName + ".ini"
        mFontsFolder = Application.StartupPath + "\Printer\Fonts"
        GetIncludedIni()
        GetPrinterInfo()
        SetDefaultColumns()
    End Sub

    ''' <summary>
    ''' Same load sequence as the other constructor, but with an explicit INI path and fonts folder.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal inifile As String, ByVal fontsfolder As String)
        mName = name
        mIniFile = inifile
        mFontsFolder = fontsfolder
        GetIncludedIni()
        GetPrinterInfo()
        SetDefaultColumns()
    End Sub

    ''' <summary>
    ''' Resolves the INCLUDE section's FILE value against the INI file's own folder. For example,
    ''' "C:\App\Printer\X.ini" with FILE=Base.ini gives "C:\App\Printer\Base.ini". It stays empty
    ''' when FILE is not set.
    ''' </summary>
    Private Sub GetIncludedIni()
        mIncludedIniFile = ""
        Dim dic As New Dictionary(mIniFile, "INCLUDE")
        Dim IncludeFile As String = dic.GetText("FILE", "")
        If IncludeFile <> "" Then
            Dim vsplit() As String = mIniFile.Split(New Char() {"\"c})
            Dim j As Integer
            For j = 0 To vsplit.Length - 2
                mIncludedIniFile += vsplit(j)
                mIncludedIniFile += "\"
            Next
            mIncludedIniFile += IncludeFile
        End If
    End Sub

    ''' <summary>
    ''' Code page -1 (the Standard ASCII printer) gives an ASCII encoding. Values below -1 use the
    ''' system default encoding, and any other value is passed to Encoding.GetEncoding.
    ''' </summary>
    Private Sub GetPrinterInfo()
        mCodePage = GetCodePage()
        If mCodePage = -1 Then
            mEncoding = New ASCIIEncoding
        Else
            If mCodePage < -1 Then
                mEncoding = Encoding.Default
            Else
                mEncoding = Encoding.GetEncoding(mCodePage)
            End If
        End If
        ' GetLeadByte reads mEncoding, so it must run after the encoding is chosen. The column and
        ' newline readers come last because they depend only on the INI files.
        mLeadByte = GetLeadByte()
        mIsoCode = GetIsoCode()
        GetCommands()
        mDpi = GetDpi()
        mPaperWidth = GetPaperWidth()
        GetColumnsInfo()
        GetNewLineInfo()
    End Sub

#End Region

#Region "Properties"

    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property

    Public Property IniFile() As String
        Get
            Return mIniFile
        End Get
        Set(ByVal value As String)
            mIniFile = value
        End Set
    End Property

    Public Property CodePage() As Integer
        Get
            Return mCodePage
        End Get
        Set(ByVal value As Integer)
            mCodePage = value
        End Set
    End Property

    Public Property Encoding() As Encoding
        Get
            Return mEncoding
        End Get
        Set(ByVal value As System.Text.Encoding)
            mEncoding = value
        End Set
    End Property

    Public Property IsoCode() As String
        Get
            Return mIsoCode
        End Get
        Set(ByVal value As String)
            mIsoCode = value
        End Set
    End Property

    Public Property PrinterCommands() As SCommand()
        Get
            Return mCommands
        End Get
        Set(ByVal value As SCommand())
            mCommands = value
        End Set
    End Property

    Public Property Dpi() As Integer
        Get
            Return mDpi
        End Get
        Set(ByVal value As Integer)
            mDpi = value
        End Set
    End Property

    Public Property PaperWidth() As Double
        Get
            Return mPaperWidth
        End Get
        Set(ByVal value As Double)
            mPaperWidth = value
        End Set
    End Property

    Public Property Columns() As SColumnsInfo()
        Get
            Return mColumns
        End Get
        Set(ByVal value As SColumnsInfo())
            mColumns = value
        End Set
    End Property

    Public Property NewLineChars() As SNewLineChar()
        Get
            Return mNewLineChars
        End Get
        Set(ByVal value As SNewLineChar())
            mNewLineChars = value
        End Set
    End Property

    Public Property PresentColumns() As Integer
        Get
            Return mPresentColumns
        End Get
        Set(ByVal value As Integer)
            mPresentColumns = value
        End Set
    End Property

    ''' <summary>
    ''' Pixel size of the laid-out printout. It is only meaningful after ParseBlocks has set mWidth
    ''' and mHeight.
    ''' </summary>
    ReadOnly Property PrintoutSize() As Size
        Get
            Return New Size(mWidth, mHeight)
        End Get
    End Property

#End Region

#Region "public printer methods"

#Region "Initialization"

    ''' <summary>
    ''' Resolves the code page in this order: the Standard ASCII name gives -1, then CODEPAGE in the
    ''' printer INI, then CODEPAGE in the included INI, then the language group whose "GENERIC
    ''' &lt;ID&gt;" equals the printer name, and finally 1252.
    ''' </summary>
    Public Function GetCodePage() As Integer
        Dim dicncp As New Dictionary(mIniFile, "CODE")
        Dim strncp As String = dicncp.GetText("CODEPAGE", "")
        Dim ncp As Integer = 1252
        Dim fcp As Boolean = False
        ' The comparison ignores case, so "standard ascii" also gives -1 without reading any INI
        ' value.
        If mName.ToUpper(CultureInfo.InvariantCulture) = STANDARD_ASCII.ToUpper(CultureInfo.InvariantCulture) Then
            Return -1
        End If
        If strncp <> "" Then
            Try
                ncp = CInt(strncp)
                fcp = True
            Catch ex As Exception
                ' A CODEPAGE that does not convert leaves fcp False, so the language-group lookup
                ' below still gets a chance to override the 1252 default.
                ncp = 1252
            End Try
        Else
            If mIncludedIniFile <> "" Then
                Dim dicncpi As New Dictionary(mIncludedIniFile, "CODE")
                strncp = dicncpi.GetText("CODEPAGE", "")
                If strncp <> "" Then
                    Try
                        ncp = CInt(strncp)
                        fcp = True
                    Catch ex As Exception
                        ncp = 1252
                    End Try
                End If
            End If
        End If
        ' This match against mName is case-sensitive, so only names in the upper-case form
        ' "GENERIC <ID>" (as built by GetGenericPrinters) pick up a group's Windows code page.
        If fcp = False Then
            Dim glangs As List(Of Dictionary.SLanguage) = Dictionary.AvailableLanguageGroups(Application.StartupPath + "\Language\Languages.ini")
            If glangs IsNot Nothing AndAlso glangs.Count > 0 Then
                For Each gr As Dictionary.SLanguage In glangs
                    If "GENERIC " + gr.LanguageID.ToUpper(CultureInfo.InvariantCulture) = mName Then
                        ncp = gr.LanguageWindCode
                        Exit For
                    End If
                Next
            End If
        End If
        Return ncp
    End Function

    Public Function GetIsoCode() As String
        Dim dicncp As New Dictionary(mIniFile, "CODE")
        Dim iso As String = dicncp.GetText("ISOCODE", "")
        If iso = "" Then
            If mIncludedIniFile <> "" Then
                Dim dicncpi As New Dictionary(mIncludedIniFile, "CODE")
                iso = dicncpi.GetText("ISOCODE", "")
            End If
        End If
        If iso = "" Then
            Dim glangs As List(Of Dictionary.SLanguage) = Dictionary.AvailableLanguageGroups(Application.StartupPath + "\Language\Languages.ini")
            If glangs IsNot Nothing AndAlso glangs.Count > 0 Then
                For Each gr As Dictionary.SLanguage In glangs
                    If "GENERIC " + gr.LanguageID.ToUpper(CultureInfo.InvariantCulture) = mName Then
                        iso = gr.LanguageCode
                        Exit For
                    End If
                Next
            End If
        End If
        If iso = "" Then
            iso = "ISO-8859-1"
        End If
        Return iso
    End Function

    ''' <summary>
    ''' For multi-byte encodings, stores the character code that the encoding returns when decoding
    ''' the single byte 240 alone. ViewString compares against this value. Single-byte encodings
    ''' give 0.
    ''' </summary>
    Public Function GetLeadByte() As Integer
        Dim leadbyte As Integer = 0
        If mEncoding.IsSingleByte = False Then
            leadbyte = AscW(mEncoding.GetString(New Byte() {CByte(240)}).ToCharArray()(0))
        End If
        Return leadbyte
    End Function

    ''' <summary>
    ''' DPI comes from the printer INI's FEATURES section, then the included INI. It is 300 when
    ''' neither sets it or the value does not convert to an integer.
    ''' </summary>
    Public Function GetDpi() As Integer
        Dim printerdic As New Dictionary(mIniFile, "FEATURES")
        Dim strdpi As String = printerdic.GetText("DPI", "")
        Dim dpi As Integer
        If strdpi <> "" Then
            Try
                dpi = CInt(strdpi)
            Catch ex As Exception
                dpi = 300
            End Try
        Else
            If mIncludedIniFile <> "" Then
                Dim printerdici As New Dictionary(mIncludedIniFile, "FEATURES")
                strdpi = printerdici.GetText("DPI", "")
                If strdpi <> "" Then
                    Try
                        dpi = CInt(strdpi)
                    Catch ex As Exception
                        dpi = 300
                    End Try
                Else
                    dpi = 300
                End If
            Else
                dpi = 300
            End If
        End If
        Return dpi
    End Function

    ''' <summary>
    ''' Parses a number followed by a unit word, such as "58mm", into inches. Millimetres are
    ''' divided by 25.4, so "58mm" gives about 2.283. Any other unit is taken as already in inches.
    ''' A string the pattern does not match gives 0.
    ''' </summary>
    Private Function GetInchesFromString(ByVal svalue As String) As Double
        Dim val As Double = 0.0
        ' Both groups are needed for a match: digits and dots for the value, then at least one
        ' word character for the unit.
        Dim rgxnotation As New Regex("(?<value>[\d\.]+)(?<unit>\w+)")
        Dim match As Match = rgxnotation.Match(svalue)
        If match.Success = True Then
            Dim value As String = match.Groups("value").Value
            Dim unit As String = match.Groups("unit").Value
            Dim success As Boolean = True
            Try
                val = CDbl(value)
            Catch ex As Exception
                success = False
            End Try
            ' A parse only counts when the number converts back to exactly the same text. This
            ' rejects strings the current culture reads differently, such as a dot treated as a
            ' group separator.
            If success = True AndAlso val.ToString() <> value Then
                success = False
            End If
            If success = False Then
                success = True
                ' Second attempt with a comma as the decimal separator, for cultures where CDbl
                ' expects one. If both attempts fail, the result is 0.
                value = value.Replace(".", ",")
                Try
                    val = CDbl(value)
                Catch ex As Exception
                    success = False
                End Try
                If success = True AndAlso val.ToString() <> value Then
                    success = False
                End If
            End If
            If success = False Then
                val = 0.0
            End If
            ' The unit comparison is case-sensitive, so "MM" is left as inches.
            If success = True AndAlso unit = "mm" Then
                val /= 25.4
            End If
        End If
        Return val
    End Function

    ''' <summary>
    ''' Mirror of GetInchesFromString that returns millimetres. Only the unit "inch" is converted,
    ''' by multiplying by 25.4, so "2.5inch" gives 63.5 when the culture parses the dot.
    ''' </summary>
    Private Function GetmmFromString(ByVal svalue As String) As Double
        Dim val As Double = 0.0
        Dim rgxnotation As New Regex("(?<value>[\d\.]+)(?<unit>\w+)")
        Dim match As Match = rgxnotation.Match(svalue)
        If match.Success = True Then
            Dim value As String = match.Groups("value").Value
            Dim unit As String = match.Groups("unit").Value
            Dim success As Boolean = True
            Try
                val = CDbl(value)
            Catch ex As Exception
                success = False
            End Try
            If success = True AndAlso val.ToString() <> value Then
                success = False
            End If
            If success = False Then
                success = True
                value = value.Replace(".", ",")
                Try
                    val = CDbl(value)
                Catch ex As Exception
                    success = False
                End Try
                If success = True AndAlso val.ToString() <> value Then
                    success = False
                End If
            End If
            If success = False Then
                val = 0.0
            End If
            If success = True AndAlso unit = "inch" Then
                val *= 25.4
            End If
        End If
        Return val
    End Function

    ''' <summary>
    ''' Reads PAPER_WIDTH from the printer INI, then the included INI, and returns it in inches, or
    ''' in millimetres when mm is True. It returns 0 when the key is missing, and ParseBlocks then
    ''' sizes the printout from its widest line.
    ''' </summary>
    Public Function GetPaperWidth(Optional ByVal mm As Boolean = False) As Double
        Dim printerdic As New Dictionary(mIniFile, "FEATURES")
        Dim strwidth As String = printerdic.GetText("PAPER_WIDTH", "")
        Dim width As Double = 0.0
        If strwidth <> "" Then
            If mm = True Then
                width = GetmmFromString(strwidth)
            Else
                width = GetInchesFromString(strwidth)
            End If
        Else
            If mIncludedIniFile <> "" Then
                Dim printerdici As New Dictionary(mIncludedIniFile, "FEATURES")
                strwidth = printerdici.GetText("PAPER_WIDTH", "")
                If strwidth <> "" Then
                    If mm = True Then
                        width = GetmmFromString(strwidth)
                    Else
                        width = GetInchesFromString(strwidth)
                    End If
                End If
            End If
        End If
        Return width
    End Function

#End Region

#Region "Text preparation"

    ''' <summary>
    ''' Maps a text to the characters used as font glyph codes. Characters listed in the CHARACTERS
    ''' sections are replaced by their decoded values. When the printer INI sets CODEPAGE, the
    ''' result is re-encoded so each output character holds one code-page byte. Without the INI
    ''' file, only the code-page conversion is applied.
    ''' </summary>
    Public Function ToCharArray(ByVal text As String) As Char()
        Dim ctext As Char() = text.ToCharArray()
        Dim ini As String = mIniFile
        If text.Length > 0 Then
            If File.Exists(ini) = True Then
                Dim translated As String = ""
                Dim poscarsub() As Integer = Nothing
                Dim nposcarsub As Integer = 0
                ' GetPairs also merges CHARACTERS from any included INI files. The first key equal
                ' to the character wins.
                Dim pairs() As APIs.Pair = GetPairs(ini, "CHARACTERS")
                If pairs IsNot Nothing AndAlso pairs.Length > 0 Then
                    Dim i As Integer
                    For i = 0 To text.Length - 1
                        Dim carstr As String = text.Substring(i, 1)
                        Dim found As Boolean = False
                        Dim j As Integer
                        For j = 0 To pairs.Length - 1
                            If pairs(j).key = carstr Then
                                'posible sublist substituion
                                Dim nvalue As String = Decode(pairs(j).value)
                                translated += nvalue
                                ' Records the position in the source text where a substitution
                                ' happened. The re-encoding loop below keeps the substituted
                                ' character at that index instead of the converted byte.
                                ReDim Preserve poscarsub(nposcarsub)
                                poscarsub(nposcarsub) = i
                                nposcarsub += 1
                                found = True
                                Exit For
                            End If
                        Next
                        If found = False Then
                            translated += carstr
                        End If
                    Next
                Else
                    translated = text
                End If
                Dim codepage As String
                Dim dicincode As New Dictionary(mIniFile, "CODE")
                codepage = dicincode.GetText("CODEPAGE", "")
                ' Only the printer INI's own CODEPAGE is checked here, not the included file. If
                ' the conversion throws, translated is left unconverted.
                If codepage <> "" Then
                    Try
                        Dim realenc As Encoding = Encoding.GetEncoding(CInt(codepage))
                        Dim uenc As New UnicodeEncoding()
                        Dim encbytes As Byte() = uenc.GetBytes(translated)
                        Dim convbytes As Byte() = Encoding.Convert(uenc, realenc, encbytes)
                        Dim i As Integer
                        Dim realtxt As String = ""
                        For i = 0 To convbytes.Length - 1
                            Dim discard As Boolean = False
                            If nposcarsub > 0 Then
                                Dim j As Integer
                                For j = 0 To nposcarsub - 1
                                    ' The recorded positions are compared with the byte index, so
                                    ' the copy from translated happens only where those indices
                                    ' coincide.
                                    If i = poscarsub(j) Then
                                        'substitution
                                        realtxt += translated.Substring(i, 1)
                                        discard = True
                                        Exit For
                                    End If
                                Next
                            End If
                            If discard = False Then
                                ' Each code-page byte becomes one character whose code is the byte
                                ' value (0 to 255). This is the form PrinterFont.GetChar receives
                                ' in ParseBlocks.
                                realtxt += ChrW(convbytes(i))
                            End If
                        Next
                        translated = realtxt
                    Catch ex As Exception
                    End Try
                End If
                ctext = translated.ToCharArray()
            Else
                'no compressed presentation form, codepage directly applied
                If mCodePage > 0 Then
                    ctext = ConvertStringToCodepage(text, mCodePage).ToCharArray()
                End If
            End If
        End If
        Return ctext
    End Function

    ''' <summary>
    ''' converts the string to the specified codepage
    ''' </summary>
    ''' <param name="txt"></param>
    ''' <param name="codepage"></param>
    ''' <returns>the final converted string to codepage representation</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function ConvertStringToCodepage(ByVal txt As String, ByVal codepage As Integer) As String
        ' Multi-byte code pages produce more than one character per source character here, because
        ' each byte becomes its own character.
        Dim realenc As Encoding = Encoding.GetEncoding(codepage)
        Dim uenc As New UnicodeEncoding()
        Dim encbytes As Byte() = uenc.GetBytes(txt)
        Dim convbytes As Byte() = Encoding.Convert(uenc, realenc, encbytes)
        Dim i As Integer
        Dim realtxt As String = ""
        For i = 0 To convbytes.Length - 1
            realtxt += ChrW(convbytes(i))
        Next
        Return realtxt
    End Function

    ''' <summary>
    ''' converts the string to the specified codepage and decodes the bytes back with the same codepage
    ''' </summary>
    ''' <param name="txt"></param>
    ''' <param name="codepage"></param>
    ''' <returns>the string decoded from the codepage bytes</returns>
    ''' <remarks>
    ''' </remarks>
    Private Function ConvertStringToUnicode(ByVal txt As String, ByVal codepage As Integer) As String
        ' Unlike ConvertStringToCodepage, this decodes the bytes again, so characters the code
        ' page cannot represent come back as the encoding's replacement characters.
        Dim realenc As Encoding = Encoding.GetEncoding(codepage)
        Dim uenc As New UnicodeEncoding()
        Dim encbytes As Byte() = uenc.GetBytes(txt)
        Dim convbytes As Byte() = Encoding.Convert(uenc, realenc, encbytes)
        Return realenc.GetString(convbytes)
    End Function

    ''' <summary>
    ''' Decodes INI escapes. "\\" gives a backslash, "\x" followed by hex gives the character for
    ''' that byte, and "\" followed by a decimal number from 0 to 255 gives that character, so "\65"
    ''' gives "A". Anything else, including single characters, an invalid hex string or a number
    ''' above 255, is returned unchanged.
    ''' </summary>
    Private Function Decode(ByVal value As String) As String
        Dim tovalue As String = value
        ' A lone "\" has length 1 and is returned as it stands.
        If value.Length > 1 AndAlso value.Substring(0, 1) = "\" Then
            Dim rvalue As String = value.Substring(1)
            If rvalue = "\" Then
                tovalue = "\"
            Else
                Dim hex As New Dallaza.HexEncoding()
                ' The X prefix is matched case-insensitively. The hex part is used only when
                ' IsHexFormat accepts it.
                If rvalue.Substring(0, 1).ToUpper(CultureInfo.InvariantCulture) = "X" Then
                    If rvalue.Length > 1 AndAlso hex.IsHexFormat(rvalue.Substring(1)) = True Then
                        tovalue = ChrW(hex.HexToByte(rvalue.Substring(1)))
                    End If
                Else
                    ' CByte throws for values outside 0 to 255 and Integer.Parse throws for
                    ' non-numbers. Both leave the original escape text.
                    Try
                        tovalue = ChrW(CByte(Integer.Parse(rvalue)))
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
        Return tovalue
    End Function

#End Region

#Region "View text"

    ''' <summary>
    ''' Reverses the character mapping for display. A value matching a decoded CHARACTERS entry, or
    ''' failing that a DUPLICATED_CHARACTERS entry, shows as that entry's key. Otherwise the value's
    ''' character codes are treated as bytes in the printer encoding and decoded back to Unicode.
    ''' </summary>
    Public Function ViewString(ByVal value As String) As String
        Dim view As String = value
        Dim found As Boolean = False
        Dim ini As String = mIniFile
        If File.Exists(ini) = True Then
            ' When several keys decode to the same value, the first in the merged pair list is
            ' shown.
            Dim pairs() As APIs.Pair = GetPairs(ini, "CHARACTERS")
            If pairs IsNot Nothing AndAlso pairs.Length > 0 Then
                Dim i As Integer
                For i = 0 To pairs.Length - 1
                    Dim decvalstr As String = Decode(pairs(i).value)
                    If decvalstr = value Then
                        view = pairs(i).key
                        found = True
                        Exit For
                    End If
                Next
            End If
            If found = False Then
                'additional chars not on keyboard
                Dim dpairs() As APIs.Pair = GetPairs(ini, "DUPLICATED_CHARACTERS")
                If dpairs IsNot Nothing AndAlso dpairs.Length > 0 Then
                    Dim i As Integer
                    For i = 0 To dpairs.Length - 1
                        Dim decvalstr As String = Decode(dpairs(i).value)
                        If decvalstr = value Then
                            view = dpairs(i).key
                            found = True
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        If found = False Then
            Try
                Dim enc As Encoding = mEncoding
                Dim uenc As New UnicodeEncoding()
                Dim encbytes() As Byte = Nothing
                Dim i As Integer
                Dim nbyte As Integer = 0
                ' Rebuilds the byte stream from character codes. Codes above 256 are split into a
                ' high and a low byte, so 33088 gives bytes 129 and 64. Smaller codes give a
                ' single byte.
                For i = 0 To value.Length - 1
                    Dim ch As Integer = AscW(value.Substring(i, 1))
                    If ch > 256 Then
                        ReDim Preserve encbytes(nbyte)
                        encbytes(nbyte) = CType(ch \ 256, Byte)
                        nbyte += 1
                        ReDim Preserve encbytes(nbyte)
                        encbytes(nbyte) = CType(ch Mod 256, Byte)
                        nbyte += 1
                    Else
                        ReDim Preserve encbytes(nbyte)
                        encbytes(nbyte) = CType(ch, Byte)
                        nbyte += 1
                    End If
                Next
                ' Any conversion exception is swallowed, and view keeps the original value.
                Dim convbytes As Byte() = Encoding.Convert(enc, uenc, encbytes)
                view = uenc.GetString(convbytes)
                ' A single character that decodes to the lead-byte character from GetLeadByte is
                ' shown as "?" for multi-byte encodings.
                If enc.IsSingleByte = False AndAlso value.Length = 1 AndAlso AscW(view) = mLeadByte Then
                    view = "?"
                End If
            Catch ex As Exception
            End Try
        End If
        Return view
    End Function

    ''' <summary>
    ''' Applies ViewString to each character separately, so multi-character mapped values in the INI
    ''' are not matched here.
    ''' </summary>
    Public Function ViewAllString(ByVal value As String) As String
        Dim vistr As String = ""
        Dim i As Integer
        For i = 0 To value.Length - 1
            Dim char2view As String = value.Substring(i, 1)
            vistr += ViewString(char2view)
        Next
        Return vistr
    End Function

#End Region

#End Region

#Region "private printer methods"

#Region "Initialization"

    ''' <summary>
    ''' Collects a section's key/value pairs from an INI file. Pairs from every INCLUDE FILE entry
    ''' come first, read recursively from paths relative to the including file's folder, and the
    ''' file's own section follows. Returns Nothing when the file is missing or nothing is found.
    ''' </summary>
    Private Function GetPairs(ByVal fprinter As String, ByVal section As String) As APIs.Pair()
        Dim pairs() As APIs.Pair = Nothing
        If File.Exists(fprinter) = True Then
            Dim spath As String = ""
            ' Rebuilds the folder part of the path with a trailing backslash. Because empty
            ' entries are removed, repeated separators collapse into one.
            Dim vsplit() As String = fprinter.Split(New String() {"\"}, StringSplitOptions.RemoveEmptyEntries)
            Dim j As Integer
            For j = 0 To vsplit.Length - 2
                spath += vsplit(j) + "\"
            Next
            ' Each included file is searched with the same section name, so nested includes add
            ' their pairs ahead of the parent's pairs.
            Dim ipairs() As APIs.Pair = APIs.GetPrivateProfileSectionWrapper("INCLUDE", fprinter)
            If ipairs IsNot Nothing AndAlso ipairs.Length > 0 Then
                Dim i As Integer
                For i = 0 To ipairs.Length - 1
                    If ipairs(i).key.ToUpper(CultureInfo.InvariantCulture) = "FILE" Then
                        Dim inipairs() As APIs.Pair = GetPairs(spath + ipairs(i).value, section)
                        If inipairs IsNot Nothing AndAlso inipairs.Length > 0 Then
                            pairs = AddPairs(pairs, inipairs)
                        End If
                    End If
                Next
            End If
            ' The file's own pairs are appended last. Lookups that stop at the first match
            ' therefore prefer included definitions over this file's definitions with the same
            ' key.
            Dim spairs() As APIs.Pair = APIs.GetPrivateProfileSectionWrapper(section, fprinter)
            If spairs IsNot Nothing AndAlso spairs.Length > 0 Then
                pairs = AddPairs(pairs, spairs)
            End If
        End If
        Return pairs
    End Function

    ''' <summary>
    ''' Appends thispairs after topairs, growing topairs or creating it when it is Nothing.
    ''' thispairs must not be Nothing, and every caller checks it has elements first.
    ''' </summary>
    Private Function AddPairs(ByVal topairs() As APIs.Pair, ByVal thispairs() As APIs.Pair) As APIs.Pair()
        Dim lt As Integer = 0
        If Not topairs Is Nothing Then
            lt = topairs.Length
        End If
        Dim fnum As Integer = lt + thispairs.Length - 1
        ReDim Preserve topairs(fnum)
        Dim i As Integer
        For i = lt To fnum
            topairs(i) = thispairs(i - lt)
        Next
        Return topairs
    End Function

    ''' <summary>
    ''' Builds mCommands from the COMMANDS pairs. A key such as "{\65}{B}[2]" yields the header "AB"
    ''' (each braced part decoded and concatenated) with 2 argument bytes, and the pair value
    ''' becomes the Execute text. Keys without a braced part are skipped. Commands are appended, so
    ''' this relies on running once per instance.
    ''' </summary>
    Private Sub GetCommands()
        Dim commandpairs() As APIs.Pair = GetPairs(mIniFile, "COMMANDS")
        If commandpairs IsNot Nothing AndAlso commandpairs.Length > 0 Then
            Dim descrpairs() As APIs.Pair = GetPairs(mIniFile, "COMMDESCRIPTIONS")
            Dim i As Integer
            For i = 0 To commandpairs.Length - 1
                Dim key As String = commandpairs(i).key
                ' Each match is a braced value optionally followed by a bracketed count. A value
                ' cannot be empty, so Decode always returns a non-empty header, which
                ' FilterCommands relies on.
                Dim rgxcommand As New Regex("(\{(?<value>[^\}]+)\}(\[(?<nbytes>\d+)\])?)")
                Dim mccom As MatchCollection = rgxcommand.Matches(key)
                If mccom.Count > 0 Then
                    Dim scmd As New SCommand()
                    scmd.Index = i
                    scmd.Header = ""
                    scmd.Execute = ""
                    scmd.nbytes = 0
                    scmd.DescriptionKey = ""
                    scmd.Description = ""
                    scmd.Format = ""
                    Dim msnode As Match = Nothing
                    For Each msnode In mccom
                        Dim dvalue As String = msnode.Groups("value").Value
                        scmd.Header += Decode(dvalue)
                    Next
                    ' msnode is left on the last match after the loop, so only a count written
                    ' after the final braced part is used.
                    Dim snbytes As String
                    Try
                        snbytes = msnode.Groups("nbytes").Value
                    Catch ex As Exception
                        snbytes = ""
                    End Try
                    If snbytes <> "" Then
                        scmd.nbytes = Integer.Parse(snbytes)
                    End If
                    scmd.Execute = commandpairs(i).value
                    If descrpairs IsNot Nothing AndAlso descrpairs.Length > 0 Then
                        Dim j As Integer
                        For j = 0 To descrpairs.Length - 1
                            Dim index As Integer
                            ' COMMDESCRIPTIONS keys are 1-based positions in the COMMANDS pair
                            ' list, including skipped keys. Their values read
                            ' "descriptionkey,default,format", and missing fields stay empty.
                            If Integer.TryParse(descrpairs(j).key, index) AndAlso index = i + 1 Then
                                Dim otherfields() As String = descrpairs(j).value.Split(New Char() {","c})
                                Dim descrkey As String = ""
                                Dim defvalue As String = ""
                                Dim format As String = ""
                                If otherfields.Length > 0 Then
                                    descrkey = otherfields(0)
                                End If
                                If otherfields.Length > 1 Then
                                    defvalue = otherfields(1)
                                End If
                                If otherfields.Length > 2 Then
                                    format = otherfields(2)
                                End If
                                scmd.DescriptionKey = descrkey
                                ' The description text is looked up in the application's
                                ' dictionary, using the second field as the default.
                                scmd.Description = FMain.Dictionary.GetText(descrkey, defvalue)
                                scmd.Format = format
                                Exit For
                            End If
                        Next
                    End If
                    Dim count As Integer = 0
                    If Not mCommands Is Nothing Then
                        count = mCommands.Length
                    End If
                    ReDim Preserve mCommands(count)
                    mCommands(count) = scmd
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Splits a text into blocks. Wherever a full command header starts, one command block is
    ''' emitted with the command's Execute text, followed by one character block for each of its
    ''' nbytes argument characters. Everything else becomes single-character blocks. Returns Nothing
    ''' for an empty text.
    ''' </summary>
    Public Function FilterCommands(ByVal format As String) As Block()
        Dim blocks() As Block = Nothing
        Dim numblocks As Integer = 0
        Dim i As Integer = 0
        While i < format.Length
            Dim initchar As String = format.Substring(i, 1)
            ' Characters whose Asc value is 256 or more are skipped and produce no block.
            If Asc(initchar) < 256 Then
                Dim cmdfound As Boolean = False
                If Not mCommands Is Nothing AndAlso mCommands.Length > 0 Then
                    Dim j As Integer
                    For j = 0 To mCommands.Length - 1
                        ' Commands are tried in mCommands order and the first full header match is
                        ' used. A shorter header listed earlier hides a longer one that starts the
                        ' same way.
                        If initchar = mCommands(j).Header.Substring(0, 1) Then
                            'check if complete header is present
                            Dim hlen As Integer = mCommands(j).Header.Length
                            If i + hlen <= format.Length Then
                                Dim posshead As String = format.Substring(i, mCommands(j).Header.Length)
                                If posshead = mCommands(j).Header Then
                                    'there is a command: register
                                    Dim value As String = mCommands(j).Execute
                                    Dim newblock As New Block()
                                    newblock.iscommand = True
                                    newblock.value = value
                                    ReDim Preserve blocks(numblocks)
                                    blocks(numblocks) = newblock
                                    numblocks += 1
                                    i += mCommands(j).Header.Length
                                    ' When fewer than nbytes characters remain, no argument blocks
                                    ' are added, and the remaining characters are scanned again as
                                    ' ordinary text.
                                    If mCommands(j).nbytes > 0 Then
                                        If i + mCommands(j).nbytes <= format.Length Then
                                            'add the extra bytes as characters
                                            Dim k As Integer
                                            For k = 0 To mCommands(j).nbytes - 1
                                                newblock = New Block()
                                                newblock.iscommand = False
                                                newblock.value = format.Substring(i, 1)
                                                ReDim Preserve blocks(numblocks)
                                                blocks(numblocks) = newblock
                                                numblocks += 1
                                                i += 1
                                            Next
                                        End If
                                    End If
                                    cmdfound = True
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
                ' Plain character blocks hold exactly one character. ParseBlocks later maps each
                ' one through ToCharArray and reads its first character.
                If cmdfound = False Then
                    Dim newblock As New Block()
                    newblock.iscommand = False
                    newblock.value = initchar
                    ReDim Preserve blocks(numblocks)
                    blocks(numblocks) = newblock
                    numblocks += 1
                    i += 1
                End If
            Else
                i += 1
            End If
        End While
        Return blocks
    End Function

    ''' <summary>
    ''' Reads FEATURES/COLUMNS, for example "40,42*,56". Each positive integer adds an SColumnsInfo
    ''' filled from the "COLUMNS_&lt;n&gt;" section of the printer INI or the included INI. Entries
    ''' that are empty, zero or not numeric are ignored.
    ''' </summary>
    Private Sub GetColumnsInfo()
        Dim printerdic As New Dictionary(mIniFile, "FEATURES")
        Dim columns As String = printerdic.GetText("COLUMNS", "")
        If columns = "" Then
            If mIncludedIniFile <> "" Then
                Dim printerdici As New Dictionary(mIncludedIniFile, "FEATURES")
                columns = printerdici.GetText("COLUMNS", "")
            End If
        End If
        If columns <> "" Then
            Dim vcols() As String = columns.Split(New Char() {","c})
            If vcols.Length > 0 Then
                Dim i As Integer
                Dim defined As Boolean = False
                For i = 0 To vcols.Length - 1
                    Dim column As String = vcols(i)
                    If column <> "" Then
                        Dim isdefault As Boolean = False
                        ' A trailing "*" marks the default layout. Only the first starred entry
                        ' counts, and later stars are simply removed.
                        If column.Substring(column.Length - 1) = "*" Then
                            If defined = False Then
                                isdefault = True
                                defined = True
                            End If
                            column = column.Substring(0, column.Length - 1)
                        End If
                        If column <> "" Then
                            Dim ncolumn As Integer
                            Try
                                ncolumn = CInt(column)
                            Catch ex As Exception
                                ncolumn = 0
                            End Try
                            If ncolumn > 0 Then
                                Dim scolinfo As New SColumnsInfo()
                                scolinfo.IsDefaultValue = isdefault
                                scolinfo.Columns = ncolumn
                                scolinfo.LeftMargin = 0.0
                                scolinfo.MaxTextLength = 0.0
                                scolinfo.CharsGap = 0
                                Dim nfonts As Integer = 0
                                ' The section name uses the entry with its star removed, so "42*"
                                ' reads "COLUMNS_42".
                                Dim lcol As String = "COLUMNS_" + column
                                Dim lcoldic As New Dictionary(mIniFile, lcol)
                                Dim lcoldici As Dictionary = Nothing
                                If mIncludedIniFile <> "" Then
                                    lcoldici = New Dictionary(mIncludedIniFile, lcol)
                                End If
                                Dim lmargin As String = lcoldic.GetText("LEFT_MARGIN", "")
                                If lmargin = "" AndAlso Not lcoldici Is Nothing Then
                                    lmargin = lcoldici.GetText("LEFT_MARGIN", "")
                                End If
                                If lmargin <> "" Then
                                    scolinfo.LeftMargin = GetInchesFromString(lmargin)
                                End If
                                Dim maxtextlen As String = lcoldic.GetText("MAX_TEXT_LENGTH", "")
                                If maxtextlen = "" AndAlso Not lcoldici Is Nothing Then
                                    maxtextlen = lcoldici.GetText("MAX_TEXT_LENGTH", "")
                                End If
                                If maxtextlen <> "" Then
                                    scolinfo.MaxTextLength = GetInchesFromString(maxtextlen)
                                End If
                                Dim gap As String = lcoldic.GetText("CHARACTER_GAP", "")
                                If gap = "" AndAlso Not lcoldici Is Nothing Then
                                    gap = lcoldici.GetText("CHARACTER_GAP", "")
                                End If
                                If gap <> "" Then
                                    Try
                                        scolinfo.CharsGap = CInt(gap)
                                    Catch ex As Exception
                                        scolinfo.CharsGap = 0
                                    End Try
                                End If
                                Dim fonts As String = lcoldic.GetText("FONTS", "")
                                If fonts = "" AndAlso Not lcoldici Is Nothing Then
                                    fonts = lcoldici.GetText("FONTS", "")
                                End If
                                ' An empty FONTS value leaves Fonts as Nothing, and ParseBlocks
                                ' then loads no fonts for this layout.
                                Dim vfonts() As String = fonts.Split(New Char() {","c})
                                If vfonts.Length > 0 Then
                                    Dim j As Integer
                                    For j = 0 To vfonts.Length - 1
                                        If vfonts(j) <> "" Then
                                            ReDim Preserve scolinfo.Fonts(nfonts)
                                            scolinfo.Fonts(nfonts) = vfonts(j)
                                            nfonts += 1
                                        End If
                                    Next
                                End If
                                Dim numcols As Integer = 0
                                If Not mColumns Is Nothing Then
                                    numcols = mColumns.Length
                                End If
                                ReDim Preserve mColumns(numcols)
                                mColumns(numcols) = scolinfo
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' If no entry was starred, the first configured layout becomes the default.
        ' SetDefaultColumns relies on this to choose mPresentColumns.
        If Not mColumns Is Nothing AndAlso mColumns.Length > 0 Then
            Dim defined As Boolean = False
            Dim i As Integer
            For i = 0 To mColumns.Length - 1
                If mColumns(i).IsDefaultValue = True Then
                    defined = True
                    Exit For
                End If
            Next
            If defined = False Then
                mColumns(0).IsDefaultValue = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads FEATURES/NEWLINE_CHARACTERS, a comma list of escaped characters such as "\13*,\10-". A
    ''' "*" suffix makes the entry enabled and selectable, a "-" suffix makes it enabled but not
    ''' selectable, and no suffix makes it selectable but disabled. Each value is passed through
    ''' Decode.
    ''' </summary>
    Private Sub GetNewLineInfo()
        Dim printerdic As New Dictionary(mIniFile, "FEATURES")
        Dim newline As String = printerdic.GetText("NEWLINE_CHARACTERS", "")
        Dim numnls As Integer = 0
        If newline = "" Then
            If mIncludedIniFile <> "" Then
                Dim printerdici As New Dictionary(mIncludedIniFile, "FEATURES")
                newline = printerdici.GetText("NEWLINE_CHARACTERS", "")
            End If
        End If
        If newline <> "" Then
            Dim vnewline() As String = newline.Split(New Char() {","c})
            If vnewline.Length > 0 Then
                Dim i As Integer
                For i = 0 To vnewline.Length - 1
                    If vnewline(i) <> "" Then
                        Dim enabled As Boolean = False
                        Dim selectable As Boolean = True
                        ' Only one suffix is removed, and an entry that was only a suffix is
                        ' dropped by the emptiness check below.
                        If vnewline(i).Substring(vnewline(i).Length - 1) = "*" Then
                            enabled = True
                            vnewline(i) = vnewline(i).Substring(0, vnewline(i).Length - 1)
                        ElseIf vnewline(i).Substring(vnewline(i).Length - 1) = "-" Then
                            selectable = False
                            enabled = True
                            vnewline(i) = vnewline(i).Substring(0, vnewline(i).Length - 1)
                        End If
                        If vnewline(i) <> "" Then
                            Dim realnewline As String = Decode(vnewline(i))
                            Dim snewline As New SNewLineChar()
                            snewline.selectable = selectable
                            snewline.enabled = enabled
                            snewline.value = realnewline
                            ReDim Preserve mNewLineChars(numnls)
                            mNewLineChars(numnls) = snewline
                            numnls += 1
                        End If
                    End If
                Next
            End If
        End If
    End Sub

#End Region

#Region "Text parsing"

    ''' <summary>
    ''' Closes the current line num times, so num above 1 adds blank lines. An empty line is stored
    ''' as one valid cell with code -1, which gives the line height and length 1. This does nothing
    ''' except set mStartline when no font is loaded.
    ''' </summary>
    Friend Sub InsertTerminators(ByVal num As Integer)
        mStartline = True
        If mPresentFonts Is Nothing Then Exit Sub
        Dim i As Integer
        For i = 0 To num - 1
            ' mPresentLine is Nothing both after a break and before any character, so every line
            ' after the first in a multi-line call gets the -1 cell.
            If mPresentLine Is Nothing Then
                ReDim mPresentLine(0)
                mPresentLine(0) = New PrinterFont.Character()
                mPresentLine(0).code = -1
                mPresentLine(0).isvalid = True
            End If
            ReDim Preserve mPrintoutLines(mNumLines)
            Dim newprintline As New SPrintLine()
            newprintline.line = mPresentLine
            newprintline.font = mPresentFonts(mPresentFontIndex)
            mPrintoutLines(mNumLines) = newprintline
            mNumLines += 1
            mLineCars = 0
            mValidCars = 0
            mPresentX = 0
            mPresentLine = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Appends num single-point dot cells (code -2). Reverse and underline apply only when the
    ''' caller asks for them and the current state has them on. Each dot moves mPresentX by 1 and
    ''' can trigger wrapping on its own.
    ''' </summary>
    Friend Sub InsertDots(ByVal num As Integer, ByVal honor_reverse As Boolean, ByVal honor_underline As Boolean)
        Dim chdot As New PrinterFont.Character()
        chdot.code = -2
        chdot.isdot = True
        chdot.isvalid = True
        chdot.reverse = honor_reverse AndAlso mReverse
        chdot.underline = honor_underline AndAlso mUnderline
        Dim i As Integer
        For i = 0 To num - 1
            CheckLine(1)
            ReDim Preserve mPresentLine(mLineCars)
            mPresentLine(mLineCars) = chdot
            mLineCars += 1
            mValidCars += 1
            mPresentX += 1
        Next
    End Sub

    ''' <summary>
    ''' Starts a new line when adding checkwidth points would pass mTextPoints. With mTextPoints
    ''' 600, a font width of 24 and a gap of 2, each glyph uses 26 points: after 23 glyphs x is 598,
    ''' and 598 + 26 = 624 is over 600, so the 24th glyph opens a new line. An empty line never
    ''' wraps, so an over-wide glyph still fits.
    ''' </summary>
    Private Sub CheckLine(ByVal checkwidth As Integer)
        If mTextPoints > 0 AndAlso mValidCars > 0 Then
            If mPresentX + checkwidth > mTextPoints Then
                'complete line
                ReDim Preserve mPrintoutLines(mNumLines)
                Dim newprintline As New SPrintLine()
                newprintline.line = mPresentLine
                newprintline.font = mPresentFonts(mPresentFontIndex)
                mPrintoutLines(mNumLines) = newprintline
                mLineCars = 0
                mValidCars = 0
                mPresentX = 0
                mPresentLine = Nothing
                mNumLines += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lays out blocks from FilterCommands into mPrintoutLines. It selects the column layout, loads
    ''' its fonts, converts inches to points with mDpi, then feeds command blocks to the command
    ''' handlers and text blocks into wrapped lines. At the end it computes the printout size that
    ''' Preview and PrintoutSize use.
    ''' </summary>
    Public Sub ParseBlocks(ByVal format_blocks() As Block)
        mUnderline = False
        mReverse = False
        Dim i As Integer
        Dim cols As Integer
        ' When no layout matches mPresentColumns, cols stays 0 and the first layout is used.
        ' mColumns must not be Nothing here.
        For i = 0 To mColumns.Length - 1
            If mColumns(i).Columns = mPresentColumns Then
                cols = i
                Exit For
            End If
        Next
        Dim leftmargin As Double = mColumns(cols).LeftMargin
        Dim papersize As Integer = 0
        Dim maxtextlen As Double = mColumns(cols).MaxTextLength
        Dim selectedfonts() As String = mColumns(cols).Fonts
        Dim loadedfonts() As PrinterFont = Nothing
        Dim numfonts As Integer = 0
        mCharsGap = mColumns(cols).CharsGap
        ' Clearing first means the fonts are always reloaded from "<fonts folder>\<name>.xml".
        ' Files that fail to load are skipped, so font indexes refer to the successfully loaded
        ' fonts only.
        mPfonts = Nothing
        If mPfonts Is Nothing AndAlso Not selectedfonts Is Nothing Then
            For i = 0 To selectedfonts.Length - 1
                Dim ffont As String = mFontsFolder + "\" + selectedfonts(i) + ".xml"
                Dim pprfont As New PrinterFont(ffont)
                If pprfont.FontLoadSuccessfull = True Then
                    ReDim Preserve mPfonts(numfonts)
                    mPfonts(numfonts) = pprfont
                    numfonts += 1
                End If
            Next
        End If
        loadedfonts = mPfonts
        If Not loadedfonts Is Nothing AndAlso loadedfonts.Length > 0 Then
            mPresentFonts = loadedfonts
            mPresentFontIndex = 0
        End If
        mLeftpoint = 0
        ' Inches times DPI. For example, a 0.1 inch margin at 300 DPI is 30 points, and a 2 inch
        ' text length is 600 points.
        If leftmargin > 0 Then
            mLeftpoint = CInt(leftmargin * mDpi)
        End If
        If mPaperWidth > 0.0 Then
            papersize = CInt(mPaperWidth * mDpi)
        End If
        mTextPoints = 0
        If maxtextlen > 0.0 Then
            mTextPoints = CInt(maxtextlen * mDpi)
        End If
        mPresentLine = Nothing
        mLineCars = 0
        mValidCars = 0
        mPresentX = 0
        mPrintoutLines = Nothing
        mNumLines = 0
        mStartline = True
        For i = 0 To format_blocks.Length - 1
            ' While mProcessAgain is set, even a character block is passed to ProcessCommand,
            ' which hands it to the last command as an argument.
            If format_blocks(i).iscommand = True OrElse mProcessAgain = True Then
                ProcessCommand(format_blocks(i).value)
            Else
                Dim charcode As Integer = 0
                ' The glyph code is the first character after ToCharArray's mapping. A terminator
                ' is tested on the raw block value, and a disabled terminator is dropped without
                ' printing.
                charcode = AscW(ToCharArray(format_blocks(i).value)(0))
                Dim enabled As Boolean
                If IsTerminator(format_blocks(i).value, enabled) = True Then
                    If enabled = True Then
                        InsertTerminators(1)
                    End If
                ElseIf Not mPresentFonts Is Nothing Then
                    Dim pprchar As PrinterFont.Character = mPresentFonts(mPresentFontIndex).GetChar(charcode)
                    mStartline = False
                    CheckLine(mPresentFonts(mPresentFontIndex).Width + mCharsGap)
                    pprchar.reverse = mReverse
                    pprchar.underline = mUnderline
                    pprchar.isvalid = True
                    ReDim Preserve mPresentLine(mLineCars)
                    mPresentLine(mLineCars) = pprchar
                    mLineCars += 1
                    mValidCars += 1
                    mPresentX += mPresentFonts(mPresentFontIndex).Width + mCharsGap
                End If
            End If
            ' Progress follows the block index. For example, block 3 of 8 gives 37.5, which CInt
            ' rounds to 38.
            Dim ratio As Integer = CInt(CDbl(i + 1) / CDbl(format_blocks.Length) * 100)
            If ratio > 100 Then
                ratio = 100
            End If
            RaiseEvent ParseProgress(ratio)
        Next
        ' A final line that never got a terminator is still emitted, but only if something
        ' printable was added since the last break.
        If mStartline = False AndAlso Not mPresentLine Is Nothing Then
            ReDim Preserve mPrintoutLines(mNumLines)
            Dim newprintline As New SPrintLine()
            newprintline.line = mPresentLine
            newprintline.font = mPresentFonts(mPresentFontIndex)
            mPrintoutLines(mNumLines) = newprintline
            mNumLines += 1
        End If
        If Not mPrintoutLines Is Nothing Then
            ' Height is the sum of every line's font height plus 2.
            mHeight = 0
            For i = 0 To mPrintoutLines.Length - 1
                mHeight += mPrintoutLines(i).font.Height
            Next
            mHeight += 2
            If papersize > 0 Then
                mWidth = papersize
            Else
                ' Without a paper width, the width is the widest line: font width times cell
                ' count, plus a gap between each pair of cells, plus 1. For example, 10 cells of
                ' width 24 with a gap of 2 give 240 + 18 + 1 = 259.
                mWidth = mPrintoutLines(0).font.Width * mPrintoutLines(0).line.Length + mCharsGap * (mPrintoutLines(0).line.Length - 1)
                Dim j As Integer
                For j = 1 To mPrintoutLines.Length - 1
                    Dim ll As Integer = mPrintoutLines(j).font.Width * mPrintoutLines(j).line.Length + mCharsGap * (mPrintoutLines(j).line.Length - 1)
                    If ll > mWidth Then
                        mWidth = ll
                    End If
                Next
                mWidth += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Paints the laid-out lines onto grph. A positive offset reserves a margin of that many pixels
    ''' at the top and left for yellow millimetre rulers, and shifts the printout by the same
    ''' amount. Glyph drawing is delegated to each line's PrinterFont.
    ''' </summary>
    Public Sub Preview(ByRef grph As Graphics, Optional ByVal offset As Integer = 0)
        If Not mPrintoutLines Is Nothing Then
            If offset > 0 Then
                grph.FillRectangle(Brushes.White, offset, offset, mWidth + offset, mHeight + offset)
                grph.FillRectangle(Brushes.Yellow, 0, 0, mWidth + offset, offset - 1)
                grph.FillRectangle(Brushes.Yellow, 0, offset - 1, offset - 1, mHeight + offset)
                ' Pixels per millimetre, rounded to whole pixels for tick spacing. At 300 DPI,
                ' 11.81 becomes 12.
                Dim dpmm As Double = CDbl(mDpi) / 25.4
                ' Both ruler fonts scale with offset. An offset of 30 gives 7-point numbers and a
                ' 12.5-point "mm" label.
                Dim metricsfont As New Font("Courier New", CSng(offset) * 7.0F / 30.0F)
                Using mmfont As New Font("Courier New", CSng(offset) * 5.0F / 12.0F)
                    grph.DrawString("mm", mmfont, Brushes.Black, 0.0F, 0.0F)
                End Using
                Dim cnt1 As Integer = offset
                Dim cnt2 As Integer = 0
                While cnt1 < mWidth + offset
                    ' Every fifth millimetre gets a longer tick (a third of the margin) and its
                    ' number. The other ticks are a fifth of the margin long.
                    If cnt2 Mod 5 = 0 Then
                        grph.DrawLine(Pens.Black, cnt1, 0, cnt1, offset \ 3)
                        Dim numstr As String = cnt2.ToString()
                        Dim size As SizeF = grph.MeasureString(numstr, metricsfont)
                        grph.DrawString(numstr, metricsfont, Brushes.Black, cnt1 - size.Width / 2.0F, CSng(offset \ 3 + 1))
                    Else
                        grph.DrawLine(Pens.Black, cnt1, 0, cnt1, offset \ 5)
                    End If
                    cnt1 += CInt(dpmm)
                    cnt2 += 1
                End While
                cnt1 = offset
                cnt2 = 0
                While cnt1 < mHeight + offset
                    If cnt2 Mod 5 = 0 Then
                        grph.DrawLine(Pens.Black, 0, cnt1, offset \ 3, cnt1)
                        Dim numstr As String = cnt2.ToString()
                        Dim size As SizeF = grph.MeasureString(numstr, metricsfont)
                        grph.DrawString(numstr, metricsfont, Brushes.Black, CSng(offset \ 3 + 1), cnt1 - size.Height / 2.0F)
                    Else
                        grph.DrawLine(Pens.Black, 0, cnt1, offset \ 5, cnt1)
                    End If
                    cnt1 += CInt(dpmm)
                    cnt2 += 1
                End While
                metricsfont.Dispose()
            Else
                grph.FillRectangle(Brushes.White, 0, 0, mWidth, mHeight)
            End If
            ' Rows start one pixel down, matching the 2 pixels added to mHeight in ParseBlocks.
            ' Each row moves down by its own font's height.
            Dim cnty As Integer = 1 + offset
            Dim lineindex As Integer
            For lineindex = 0 To mPrintoutLines.Length - 1
                Dim cntx As Integer = mLeftpoint + offset
                Dim lfont As PrinterFont = mPrintoutLines(lineindex).font
                Dim charindex As Integer
                For charindex = 0 To mPrintoutLines(lineindex).line.Length - 1
                    If mPrintoutLines(lineindex).line(charindex).isvalid = True Then
                        Dim gap As Integer = mCharsGap
                        ' The last cell on a line is drawn without the trailing character gap.
                        ' This matches the width formula in ParseBlocks.
                        If charindex = mPrintoutLines(lineindex).line.Length - 1 Then
                            gap = 0
                        End If
                        lfont.DrawCharacter(grph, mPrintoutLines(lineindex).line(charindex), cntx, cnty, gap)
                    End If
                Next
                cnty += lfont.Height
                Dim ratio As Integer = CInt(CDbl(lineindex + 1) / CDbl(mPrintoutLines.Length) * 100)
                If ratio > 100 Then
                    ratio = 100
                End If
                RaiseEvent PreviewProgress(ratio)
            Next
        End If
    End Sub

#End Region

#Region "Print commands"

    ''' <summary>
    ''' While an argument is pending, the block goes straight to the previous command. Otherwise the
    ''' handler whose name is a case-insensitive prefix of cmd is run. Text matching no handler is
    ''' ignored.
    ''' </summary>
    Private Sub ProcessCommand(ByVal cmd As String)
        If mProcessAgain = True Then
            mProcessAgain = False
            mLastPrinterCommand.Execute(cmd)
        Else
            Dim i As Integer
            For i = 0 To mPrinterCommands.Length - 1
                Dim test As String = mPrinterCommands(i).mCommand.ToUpper(CultureInfo.InvariantCulture)
                If cmd.Length >= test.Length Then
                    If cmd.Substring(0, test.Length).ToUpper(CultureInfo.InvariantCulture) = test Then
                        mPrinterCommands(i).Execute(cmd)
                        Exit For
                    End If
                End If
            Next
        End If
    End Sub

#End Region

#Region "Text tools"

    ''' <summary>
    ''' Returns whether character equals a configured newline value. enabled is written only when a
    ''' match is found, so callers must not rely on it otherwise.
    ''' </summary>
    Private Function IsTerminator(ByVal character As String, ByRef enabled As Boolean) As Boolean
        Dim isterm As Boolean = False
        If Not mNewLineChars Is Nothing AndAlso mNewLineChars.Length > 0 Then
            Dim i As Integer
            For i = 0 To mNewLineChars.Length - 1
                If character = mNewLineChars(i).value Then
                    enabled = mNewLineChars(i).enabled
                    isterm = True
                    Exit For
                End If
            Next
        End If
        Return isterm
    End Function

#End Region

#End Region

#Region "Common public methods"

    ''' <summary>
    ''' Sets mPresentColumns to the layout marked default. GetColumnsInfo guarantees one is marked
    ''' whenever any layout exists.
    ''' </summary>
    Public Sub SetDefaultColumns()
        If Not mColumns Is Nothing AndAlso mColumns.Length > 0 Then
            Dim i As Integer
            For i = 0 To mColumns.Length - 1
                If mColumns(i).IsDefaultValue = True Then
                    mPresentColumns = mColumns(i).Columns
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Serialises the current choices, for example
    ''' "{[PRN]&lt;COL&gt;42&lt;/COL&gt;&lt;TERM&gt;CR,LF&lt;/TERM&gt;}", for ManagePrinterOptions
    ''' to read back. Only selectable, enabled carriage return and line feed entries are listed.
    ''' Returns an empty string when no layouts are configured.
    ''' </summary>
    Public Function SetPrinterOptions() As String
        If Not mColumns Is Nothing Then
            Dim strproptions As String = "{[PRN]"
            strproptions += "<COL>" + mPresentColumns.ToString() + "</COL>"
            Dim termcad As String = ""
            Dim j As Integer
            If Not mNewLineChars Is Nothing Then
            For j = 0 To mNewLineChars.Length - 1
                If mNewLineChars(j).selectable = True AndAlso mNewLineChars(j).enabled = True Then
                    Dim realcad As String = ""
                    ' Any other newline character has no name in this format and is left out of
                    ' the TERM list.
                    If mNewLineChars(j).value = CStr(Chr(13)) Then
                        realcad = "CR"
                    ElseIf mNewLineChars(j).value = CStr(Chr(10)) Then
                        realcad = "LF"
                    End If
                    If realcad <> "" Then
                        If termcad <> "" Then
                            termcad += ","
                        End If
                        termcad += realcad
                    End If
                End If
            Next
            End If
            If termcad <> "" Then
                strproptions += "<TERM>" + termcad + "</TERM>"
            End If
            strproptions += "}"
            Return strproptions
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Applies a string produced by SetPrinterOptions. The column count is accepted only if a
    ''' configured layout has it. Every selectable newline character is enabled if it is named in
    ''' TERM and disabled otherwise, while non-selectable ones keep their state.
    ''' </summary>
    Public Sub ManagePrinterOptions(ByVal options As String)
        If options <> "" Then
            Dim ipr As Integer = InStr(options, "{[PRN]")
            If ipr > 0 Then
                ' InStr is 1-based, so adding 5 to its result as a 0-based index skips the six
                ' characters of "{[PRN]". For "{[PRN]<COL>42</COL>}", the text after the marker is
                ' "<COL>42</COL>}" and the closing brace found at position 14 trims it to
                ' "<COL>42</COL>".
                Dim proptions As String = options.Substring(ipr + 5)
                Dim fpr As Integer = InStr(proptions, "}")
                If fpr > 0 Then
                    proptions = proptions.Substring(0, fpr - 1)
                    If proptions <> "" Then
                        If Not mColumns Is Nothing AndAlso mColumns.Length > 0 Then
                            Dim rgxmatch As New Regex(".*<COL>(?<pcol>.+)</COL>.*")
                            Dim match As Match = rgxmatch.Match(proptions)
                            Dim pcol As Integer
                            If match.Success = True Then
                                If Integer.TryParse(match.Groups("pcol").Value, pcol) = True Then
                                    Dim i As Integer
                                    For i = 0 To mColumns.Length - 1
                                        If mColumns(i).Columns = pcol Then
                                            mPresentColumns = pcol
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' The isset flags record which selectable entries TERM named. The loop at
                        ' the end disables the rest, so options without a TERM tag turn off every
                        ' selectable terminator.
                        If Not mNewLineChars Is Nothing AndAlso mNewLineChars.Length > 0 Then
                            Dim i As Integer
                            For i = 0 To mNewLineChars.Length - 1
                                mNewLineChars(i).isset = False
                            Next
                            Dim rgxtermin As New Regex(".*<TERM>(?<pterm>.+)</TERM>.*")
                            Dim mttermin As Match = rgxtermin.Match(proptions)
                            If mttermin.Success = True Then
                                Dim termin As String = mttermin.Groups("pterm").Value
                                Dim vterm() As String = termin.Split(New Char() {","c})
                                If vterm.Length > 0 Then
                                    Dim vtel As String
                                    For Each vtel In vterm
                                        Dim valterm As String = ""
                                        If vtel = "CR" Then
                                            valterm = Chr(13)
                                        ElseIf vtel = "LF" Then
                                            valterm = Chr(10)
                                        End If
                                        If valterm.Length > 0 Then
                                            Dim j As Integer
                                            For j = 0 To mNewLineChars.Length - 1
                                                If mNewLineChars(j).selectable = True AndAlso mNewLineChars(j).value = valterm Then
                                                    mNewLineChars(j).enabled = True
                                                    mNewLineChars(j).isset = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                            ' Non-selectable entries are skipped here, so their enabled state from
                            ' the INI is kept.
                            Dim k As Integer
                            For k = 0 To mNewLineChars.Length - 1
                                If mNewLineChars(k).selectable = True AndAlso mNewLineChars(k).isset = False Then
                                    mNewLineChars(k).enabled = False
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Lists the upper-cased base names of the ".ini" files in "&lt;startup&gt;\Printer", leaving
    ''' out DEFAULT.INI and any name starting with GENERIC. Returns Nothing when the folder is
    ''' missing or has no such files.
    ''' </summary>
    Public Shared Function GetPrinters() As String()
        Dim printernames() As String = Nothing
        Dim nprinters As Integer = 0
        Dim printer_path As String = Application.StartupPath + "\Printer"
        Dim printer_files() As String = Nothing
        If Directory.Exists(printer_path) = True Then
            printer_files = Directory.GetFiles(printer_path)
            If Not printer_files Is Nothing AndAlso printer_files.Length > 0 Then
                For Each prfile As String In printer_files
                    Dim strarr() As String = prfile.Split(New String() {"\", "/"}, StringSplitOptions.RemoveEmptyEntries)
                    Dim onlyname As String = strarr(strarr.Length - 1)
                    onlyname = onlyname.ToUpper(CultureInfo.InvariantCulture)
                    If onlyname.Length > 4 AndAlso onlyname.Substring((onlyname.Length - 4), 4) = ".INI" Then
                        If onlyname <> "DEFAULT.INI" Then
                            If onlyname.StartsWith("GENERIC") = False Then
                                Dim prname As String = onlyname.Substring(0, onlyname.Length - 4)
                                ReDim Preserve printernames(nprinters)
                                printernames(nprinters) = prname
                                nprinters += 1
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return printernames
    End Function

    ''' <summary>
    ''' Builds one generic printer per language group, named "GENERIC &lt;ID&gt;". Its display name
    ''' comes from the dictionary entry for the group's name, formatted with the group's Windows
    ''' code page, or is the bare ID when there is no entry. A Standard ASCII entry is always added
    ''' last, even when no groups are found.
    ''' </summary>
    Public Shared Function GetGenericPrinters() As GenericPrinter()
        Dim genpnames() As GenericPrinter = Nothing

        Dim groupslist As List(Of Dictionary.SLanguage) = Dictionary.AvailableLanguageGroups(Application.StartupPath + "\Language\Languages.ini")
        Dim nprinters As Integer = 0
        If (Not groupslist Is Nothing) AndAlso (groupslist.Count > 0) Then
            For Each group As Dictionary.SLanguage In groupslist
                'hay printer generico para el codepage
                Dim generickey As String = group.LanguageName.ToUpper(CultureInfo.InvariantCulture)
                Dim generictrName As String = FMain.Dictionary.GetText(generickey, "")
                Dim groupID As String = group.LanguageID.ToUpper(CultureInfo.InvariantCulture)
                Dim genericName As String = groupID
                If generictrName <> "" Then
                    genericName = String.Format(generictrName, group.LanguageWindCode.ToString())
                End If

                Dim newgpr As New GenericPrinter
                newgpr.Name = "GENERIC " + groupID
                newgpr.TranslatedName = genericName

                ReDim Preserve genpnames(nprinters)
                genpnames(nprinters) = newgpr

                nprinters += 1

            Next
        End If
        ' The final slot is added unconditionally, so the result always has at least one element.
        ReDim Preserve genpnames(nprinters)
        Dim lastgpr As New GenericPrinter
        lastgpr.Name = "GENERIC " + STANDARD_ASCII.ToUpper(CultureInfo.InvariantCulture)
        lastgpr.TranslatedName = STANDARD_ASCII
        genpnames(nprinters) = lastgpr

        Return genpnames
    End Function

    ''' <summary>
    ''' List item for a generic printer. Name is the internal printer name and TranslatedName is
    ''' what ToString shows, for example in list controls.
    ''' </summary>
    Public Class GenericPrinter
        Public Name As String
        Public TranslatedName As String

        Public Overrides Function ToString() As String
            Return TranslatedName
        End Function
    End Class


End Class
