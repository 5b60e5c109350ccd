' Reads localized text and language descriptions from Windows INI files through the kernel32
' profile functions. Dictionary.GetText looks up a key in the section named after its language
' inside one dictionary file. If a Languages.ini in the same folder describes that language, it
' re-decodes the text with that language's code page, then turns single "|" into line breaks while
' keeping "||" as a literal "|". The shared methods parse the LANGUAGES or GROUPS section of a
' languages file into SLanguage records. AvailableLanguages also opens each language's own INI to
' read its display name.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Globalization

Public Class APIs

    ''' <summary>
    ''' Callers pass a string pre-filled with nulls as lpReturnedString, give its length as nSize,
    ''' and then scan that same string for the first null.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)> _
 Public Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, _
     ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, _
     ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    End Function

    ''' <summary>
    ''' The section comes back as "key=value" entries separated by nulls, which is why the wrapper
    ''' below splits on Chr(0).
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)> _
     Public Shared Function GetPrivateProfileSection(ByVal lpAppName As String, _
     ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    End Function

    ''' <summary>
    ''' Turns one INI section into key/value pairs using a fixed 10000-character buffer. Returns
    ''' Nothing, not an empty array, when the section is missing or empty, or when no entry has a
    ''' non-empty value.
    ''' </summary>
    Public Shared Function GetPrivateProfileSectionWrapper(ByVal lpAppName As String, _
         ByVal lpFileName As String) As Pair()
        Dim szData As String
        Dim ipos, iresult, numrows As Integer
        Dim retVal() As Pair = Nothing
        szData = New String(Chr(0), 10000)
        ipos = 0
        ' The buffer length in characters, 10000, is the size passed to the API.
        numrows = Len(szData)
        iresult = GetPrivateProfileSection(lpAppName, szData, numrows, lpFileName)

        If iresult > 0 Then
            Dim del2(0) As Char
            ' Splitting on the null char with RemoveEmptyEntries drops both the separators and the
            ' unused null padding at the end of the buffer.
            Dim aSeps() As String = szData.Split(del2, StringSplitOptions.RemoveEmptyEntries)
            If aSeps.Length > 0 Then
                For Each value As String In aSeps
                    Dim delimiter() As String = {"="}
                    ' Empty pieces are dropped, so "k=" yields one piece and is skipped. "k==v"
                    ' gives the value "v".
                    Dim aSeps2() As String = value.Split(delimiter, StringSplitOptions.RemoveEmptyEntries)
                    If aSeps2.Length >= 2 Then
                        Dim p As Pair = New Pair
                        p.key = aSeps2(0)
                        ' Values that contain "=" are rejoined: "A=x=y" becomes key "A", value
                        ' "x=y".
                        For i As Integer = 1 To aSeps2.Length - 1
                            If (i > 1) Then p.value &= "="
                            p.value &= aSeps2(i)
                        Next
                        ' The array grows by one slot per accepted pair, so its length always
                        ' equals ipos.
                        ReDim Preserve retVal(ipos)
                        retVal(ipos) = p
                        ipos += 1
                    End If
                Next
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' One INI entry: the text before the first "=" and everything after it.
    ''' </summary>
    Public Structure Pair
        Public key As String
        Public value As String
    End Structure

End Class

Public Class Dictionary
#Region "Private members"
    Private mDictionaryFile As String
    Private mLanguage As String
#End Region
    Public Sub New(DictionaryFile As String, Language As String)
        mDictionaryFile = DictionaryFile
        mLanguage = Language
    End Sub

#Region "Properties"
    Public ReadOnly Property DictionaryFile() As String
        Get
            Return mDictionaryFile
        End Get
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns DefaultText unchanged when no language was given. Otherwise the API copies
    ''' DefaultText into the buffer when the key is missing, so a default also goes through the
    ''' decoding and "|" handling below.
    ''' </summary>
    Public Function GetText(Key As String, DefaultText As String) As String
        If mLanguage Is Nothing Then
            Return DefaultText
        End If
        Dim temp As String
        Dim iPos As Integer
        ' Results longer than the 511 characters that fit before the terminating null are cut
        ' short by the API.
        temp = New [String](ChrW(0), 512)
        APIs.GetPrivateProfileString(mLanguage, Key, DefaultText, temp, Len(temp), mDictionaryFile)
        ' InStr is 1-based, so iPos - 1 is the count of characters before the first null. If no
        ' null is found the result becomes empty.
        iPos = InStr(temp, Chr(0))
        If iPos = 0 Then
            temp = ""
        Else
            temp = temp.Substring(0, iPos - 1)
        End If
        If temp.Length > 0 Then
            Dim f As New System.IO.FileInfo(mDictionaryFile)
            ' Languages.ini is always looked up in the folder of the dictionary file, matched by
            ' language name, not ID.
            Dim languagedef As SLanguage = LanguageInfoFromName(f.Directory.FullName & "\Languages.ini", mLanguage)
            If languagedef IsNot Nothing Then
                ' LanguageWindCode is used directly as a code page number.
                Dim cp1 As Encoding = Encoding.GetEncoding(languagedef.LanguageWindCode)
                Dim cpUTF16 As Encoding = Encoding.Unicode
                Dim bytesCp As Byte() = New Byte(temp.Length - 1) {}
                Try
                    For i As Integer = 0 To temp.Length - 1
                        ' Each character is taken as one byte of that code page. A character above
                        ' 255 makes CByte overflow, and the catch then turns the whole text into
                        ' spaces of the same length.
                        bytesCp(i) = CByte(AscW(temp(i)))
                    Next
                Catch ex As Exception
                    For i As Integer = 0 To temp.Length - 1
                        bytesCp(i) = 32
                    Next
                End Try
                Dim bytesUTF16 As Byte() = Encoding.Convert(cp1, cpUTF16, bytesCp)
                Dim utf16 As String = cpUTF16.GetString(bytesUTF16)
                temp = utf16
            End If
            Dim otemp As String = temp
            Dim temp2 As String = ""
            Dim pieces() As String = Nothing
            Dim inext As Integer = 0
            ' Splits on "||". With i 1-based, Substring(0, i - 1) is the text before the bars and
            ' Substring(i + 1) starts after both. For "ab||c": i = 3, piece "ab", rest "c".
            While otemp.Length > 0
                Dim i As Integer = InStr(otemp, "||")
                If i > 0 Then
                    ReDim Preserve pieces(inext)
                    pieces(inext) = otemp.Substring(0, i - 1)
                    inext += 1
                    otemp = otemp.Substring(i + 1)
                Else
                    ReDim Preserve pieces(inext)
                    pieces(inext) = otemp
                    inext += 1
                    otemp = ""
                End If
            End While
            ' Within each piece a single "|" becomes a line break, and pieces are rejoined with
            ' one "|". "a|b||c" becomes "a", newline, "b|c".
            For i As Integer = 0 To pieces.Length - 1
                pieces(i) = pieces(i).Replace("|", vbNewLine)
                temp2 &= pieces(i)
                If i < pieces.Length - 1 Then
                    temp2 &= "|"
                End If
            Next
            temp = temp2

        End If
        Return temp
    End Function
#End Region
    Public ReadOnly Property Language As String
        Get
            Return mLanguage
        End Get
    End Property

    ''' <summary>
    ''' One language or group entry from a languages file. Sorting uses LanguageName, and ToString
    ''' shows the localized name.
    ''' </summary>
    Public Class SLanguage
        Implements IComparable
        Public LanguageName As String
        Public LocalLanguageName As String
        Public LanguageID As String
        Public LanguageCode As String
        ''' <summary>
        ''' Code page number read from the third field of a LANGUAGES entry, or the second field of
        ''' a GROUPS entry. AvailableLanguages sets it to 0 when that field is empty.
        ''' </summary>
        Public LanguageWindCode As Integer
        ''' <summary>
        ''' Stays Nothing when no LCID parses as an integer.
        ''' </summary>
        Public LanguageLCID As List(Of Integer)
        ''' <summary>
        ''' Orders by LanguageName with VB string comparison. Passing anything other than an
        ''' SLanguage throws ArgumentException.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
            If TypeOf obj Is SLanguage Then
                Dim comp As SLanguage = CType(obj, SLanguage)
                If (Me.LanguageName > comp.LanguageName) Then
                    Return 1
                ElseIf (Me.LanguageName < comp.LanguageName) Then
                    Return -1
                Else
                    Return 0
                End If
            Else
                Throw New ArgumentException("object is not a SLanguage")
            End If
        End Function
        Public Overrides Function ToString() As String
            Return Me.LocalLanguageName
        End Function
    End Class

    ''' <summary>
    ''' Entries read "name;code;codepage[;lcid,lcid...]", e.g. "English;en;1252;1033,2057". Returns
    ''' the first entry whose name matches ignoring case (invariant culture), or Nothing if the file
    ''' is missing or nothing matches.
    ''' </summary>
    Public Shared Function LanguageInfoFromName(inifile As String, langname As String) As SLanguage
        Dim p As SLanguage = Nothing

        If File.Exists(inifile) Then
            Dim result As APIs.Pair() = APIs.GetPrivateProfileSectionWrapper("LANGUAGES", inifile)
            If result IsNot Nothing Then
                If result.Length > 0 Then
                    For Each entry As APIs.Pair In result
                        Dim delimiter() As String = {";"}
                        Dim pieces() As String = entry.value.Split(delimiter, StringSplitOptions.None)
                        ' The matching entry must have at least three fields and a numeric third
                        ' field, or the indexing and CInt below throw.
                        If pieces(0).ToUpper(CultureInfo.InvariantCulture) = langname.ToUpper(CultureInfo.InvariantCulture) Then
                            p = New SLanguage
                            p.LanguageID = entry.key
                            p.LanguageName = pieces(0)
                            p.LanguageCode = pieces(1)
                            p.LanguageWindCode = CInt(pieces(2))
                            If pieces.Length > 3 AndAlso pieces(3) <> "" Then
                                Dim delimiter2() As String = {","}
                                Dim lcidv() As String = pieces(3).Split(delimiter2, StringSplitOptions.RemoveEmptyEntries)
                                For Each item As String In lcidv
                                    Dim lcid As Integer
                                    ' LCIDs that are not integers are skipped silently.
                                    If Integer.TryParse(item, lcid) Then
                                        If p.LanguageLCID Is Nothing Then p.LanguageLCID = New List(Of Integer)
                                        p.LanguageLCID.Add(lcid)
                                    End If

                                Next
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        Return p
    End Function

    ''' <summary>
    ''' Same parsing as LanguageInfoFromName, but matches the entry key, the ID, instead of the
    ''' first field.
    ''' </summary>
    Public Shared Function LanguageInfoFromID(inifile As String, langID As String) As SLanguage
        Dim p As SLanguage = Nothing

        If File.Exists(inifile) Then
            Dim result As APIs.Pair() = APIs.GetPrivateProfileSectionWrapper("LANGUAGES", inifile)
            If result IsNot Nothing Then
                If result.Length > 0 Then
                    For Each entry As APIs.Pair In result
                        Dim delimiter() As String = {";"}
                        Dim pieces() As String = entry.value.Split(delimiter, StringSplitOptions.None)
                        If entry.key.ToUpper(CultureInfo.InvariantCulture) = langID.ToUpper(CultureInfo.InvariantCulture) Then
                            p = New SLanguage
                            p.LanguageID = entry.key
                            p.LanguageName = pieces(0)
                            p.LanguageCode = pieces(1)
                            p.LanguageWindCode = CInt(pieces(2))
                            If pieces.Length > 3 AndAlso pieces(3) <> "" Then
                                Dim delimiter2() As String = {","}
                                Dim lcidv() As String = pieces(3).Split(delimiter2, StringSplitOptions.RemoveEmptyEntries)
                                For Each item As String In lcidv
                                    Dim lcid As Integer
                                    If Integer.TryParse(item, lcid) Then
                                        If p.LanguageLCID Is Nothing Then p.LanguageLCID = New List(Of Integer)
                                        p.LanguageLCID.Add(lcid)
                                    End If

                                Next
                            End If
                            Exit For
                        End If
                    Next
                End If
            End If
        End If

        Return p
    End Function

    ''' <summary>
    ''' Builds a record for every LANGUAGES entry, sorted by LanguageName. An empty code page field
    ''' becomes 0. If "&lt;LanguageName&gt;.ini" exists beside the languages file, its LANGUAGE_NAME
    ''' text becomes LocalLanguageName; otherwise LanguageName is used.
    ''' </summary>
    Public Shared Function AvailableLanguages(inifile As String, Optional with_texts As Boolean = False) As List(Of SLanguage)
        Dim p As New List(Of SLanguage)

        If File.Exists(inifile) Then
            Dim iniFileInfo As New FileInfo(inifile)
            Dim iniDirectory As String = iniFileInfo.DirectoryName
            Dim result As APIs.Pair() = APIs.GetPrivateProfileSectionWrapper("LANGUAGES", inifile)
            If result IsNot Nothing Then
                If result.Length > 0 Then
                    For Each entry As APIs.Pair In result
                        Dim delimiter() As String = {";"}
                        Dim pieces() As String = entry.value.Split(delimiter, StringSplitOptions.None)
                        Dim l As New SLanguage()
                        l.LanguageID = entry.key
                        l.LanguageName = pieces(0)
                        l.LanguageCode = pieces(1)
                        If pieces(2) <> "" Then
                            l.LanguageWindCode = CInt(pieces(2))
                        Else
                            l.LanguageWindCode = 0
                        End If
                        If pieces.Length > 3 AndAlso pieces(3) <> "" Then
                            Dim delimiter2() As String = {","}
                            ' Empty pieces are kept here, but TryParse rejects them, so the result
                            ' matches the other readers.
                            Dim lcidv() As String = pieces(3).Split(delimiter2, StringSplitOptions.None)
                            For Each item As String In lcidv
                                Dim lcid As Integer
                                If Integer.TryParse(item, lcid) Then
                                    If l.LanguageLCID Is Nothing Then l.LanguageLCID = New List(Of Integer)
                                    l.LanguageLCID.Add(lcid)
                                End If
                            Next
                        End If
                        Dim local_name As String = l.LanguageName
                        Dim available_texts As Boolean = False
                        If File.Exists(iniDirectory & "\" & l.LanguageName & ".ini") Then
                            available_texts = True
                            ' GetText on this dictionary reads Languages.ini from the same folder
                            ' again for every language with a text file, to decode LANGUAGE_NAME.
                            Dim dic As New Dictionary(iniDirectory & "\" & l.LanguageName & ".ini", l.LanguageName)
                            Dim tname As String = dic.GetText("LANGUAGE_NAME", "")
                            If tname <> "" Then
                                local_name = tname
                            End If
                        End If
                        l.LocalLanguageName = local_name
                        ' With with_texts True, only languages whose text file exists are kept.
                        If Not with_texts OrElse available_texts Then
                            p.Add(l)
                        End If

                    Next
                    p.Sort()
                End If
            End If
        End If

        Return p
    End Function

    ''' <summary>
    ''' GROUPS entries put the code page second and the code third: "name;codepage;code". They are
    ''' returned in file order, unsorted, and need a numeric second field.
    ''' </summary>
    Public Shared Function AvailableLanguageGroups(inifile As String) As List(Of SLanguage)
        Dim p As New List(Of SLanguage)

        If File.Exists(inifile) Then
            Dim result As APIs.Pair() = APIs.GetPrivateProfileSectionWrapper("GROUPS", inifile)
            If result IsNot Nothing Then
                If result.Length > 0 Then
                    For Each entry As APIs.Pair In result
                        Dim delimiter() As String = {";"}
                        Dim pieces() As String = entry.value.Split(delimiter, StringSplitOptions.None)
                        Dim l As New SLanguage()
                        l.LanguageID = entry.key
                        l.LanguageName = pieces(0)
                        l.LanguageWindCode = CInt(pieces(1))
                        l.LanguageCode = pieces(2)
                        p.Add(l)
                    Next
                End If
            End If
        End If

        Return p
    End Function

    ''' <summary>
    ''' Collects the IDs of every language whose name matches ignoring case, so the result may hold
    ''' several IDs or none. Because it goes through AvailableLanguages, each language's text file
    ''' is opened along the way.
    ''' </summary>
    Public Shared Function LanguageId(inifile As String, language_name As String) As List(Of String)
        Dim p As New List(Of String)

        Dim l As List(Of SLanguage) = AvailableLanguages(inifile)
        For Each Lang As SLanguage In l
            If Lang.LanguageName.ToUpper(CultureInfo.InvariantCulture) = language_name.ToUpper(CultureInfo.InvariantCulture) Then
                p.Add(Lang.LanguageID)
            End If
        Next

        Return p
    End Function


End Class
