' Exports one archive table to PrintArchive.xml in the application folder and opens it with the
' program associated with .xml files. The document names a stylesheet, lists the field names as
' columns and writes each record's ';'-separated values. Foreign-key numbers are replaced with the
' referenced records' values, and coded values with their descriptions. getDetails fills the
' customer and scale fields from the database before they are written, and ToXml escapes each text
' through the XML_ESCAPE table.
Imports Dallaza
Imports System.IO
Public Class PrintTable
    Inherits Base
    ''' <summary>
    ''' Pairs a character with the text that replaces it in the exported XML.
    ''' </summary>
    Public Class CXmlEscape
        Public Value As String
        Public Escape As String
        Public Sub New(ByVal val As String, ByVal esc As String)
            Value = val
            Escape = esc
        End Sub
    End Class
    ''' <summary>
    ''' ToXml applies these in this order. &amp; comes first so that the ampersands added by later
    ''' replacements are not escaped again. A double quote becomes an apostrophe rather than an
    ''' entity.
    ''' </summary>
    Public Shared XML_ESCAPE() As CXmlEscape = { _
                            New CXmlEscape("&", "&amp;"), _
                            New CXmlEscape("<", "&lt;"), _
                            New CXmlEscape(">", "&gt;"), _
                            New CXmlEscape("""", "'"), _
                            New CXmlEscape("(", "&#x28;"), _
                            New CXmlEscape(")", "&#x29;") _
                            }

    Private myTable As Table
    Private mRecord As Record
    Private mField As FieldStructure
    Private scaleName As String
    Private scaleVersion As String
    Private customerName As String

    Public Sub New(ByVal TTable As Table)
        myTable = TTable
    End Sub

    Public Sub printArchive(ByVal idscale As Integer)
        ' The scale supplies both the encoding name for the XML declaration and the code page for
        ' the writer, so the declared encoding and the real one agree.
        Dim mScale As New Scale(idscale, Nothing)
        Dim isoCode As String = mScale.GetIsoCode()
        Dim finalEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(mScale.GetCodePage())
        Dim splittedRow() As String
        Dim fileOut As New FileInfo(Application.StartupPath & "\PrintArchive.xml")
        Dim strValori() As String = New String() {vbCrLf, vbCr, vbLf} 'sistema di newline
        Dim writer As StreamWriter
        Dim index As Integer = 0
        Dim archiveDetailsXSL As String
        Try
            fileOut.Delete()
        Catch ex As Exception
            'non importa se non riesce a cancellarlo
        End Try
        ' Overwrites any existing file.
        writer = New StreamWriter(fileOut.FullName, False, finalEncoding)
        Try
            writer.WriteLine("<?xml version='1.0' encoding='" & isoCode & "'?>")

            ' A stylesheet in the Customization folder takes precedence over the default one; the
            ' href is relative to the XML file's folder.
            If File.Exists(Application.StartupPath & "\Customization\PrintArchives.xsl") Then
                archiveDetailsXSL = "Customization\PrintArchives.xsl"
            Else
                archiveDetailsXSL = "PrintArchives.xsl"
            End If
            writer.WriteLine("<?xml-stylesheet type='text/xsl' href='" & archiveDetailsXSL & "'?>")
            writer.WriteLine("<Archive>")
            writer.WriteLine("<ArchiveName>" & ToXml(myTable.Name) & "</ArchiveName>")
            ' Must run before the three lines below, which write the fields it fills.
            getDetails()
            writer.WriteLine("<CustName>" & ToXml(customerName) & "</CustName>")
            writer.WriteLine("<ScaleName>" & ToXml(scaleName) & "</ScaleName>")
            writer.WriteLine("<ScaleVersion>" & ToXml(scaleVersion) & "</ScaleVersion>")
            index = 0
            writer.WriteLine("<Columns>")
            ' Column0 is the record index, so the field at position n is titled Column(n+1) while
            ' its data is written as Value n.
            writer.WriteLine("<Column" & index.ToString & ">INDEX</Column" & index.ToString & ">")
            For Each mField In myTable.Fields
                index += 1
                writer.WriteLine("<Column" & index.ToString & ">" & ToXml(mField.Name) & "</Column" & index.ToString & ">")
            Next
            writer.WriteLine("</Columns>")
            writer.WriteLine("<Records>")
            For Each mRecord In myTable.Records

                ' Records whose whole value is "NULL" are left out.
                If mRecord.Value <> "NULL" Then
                    writer.WriteLine("<Record>")
                    writer.WriteLine("<Index>" & mRecord.Index.ToString & "</Index>")
                    splittedRow = mRecord.Value.Split(";"c)
                    ' The piece after the last ';' is never written: "5;abc;" splits into three
                    ' pieces and only pieces 0 and 1 are exported. Pieces beyond the table's field
                    ' count are also dropped.
                    For index = 0 To splittedRow.Length - 2
                        ' In ScaleIO importa grappe o tariffe con valore vuoto (0-12580 =>,100,000,,)
                        ' questi valori andavano in eccezione perche' trattati come valore numerico
                        If splittedRow(index) = "" Then splittedRow(index) = " "

                        If index >= myTable.Fields.Items.Count Then Exit For
                        ' Fields that point to another table of the same parent hold record
                        ' numbers into that table instead of data.
                        If myTable.Fields(index).ForeignTable > -1 Then
                            If myTable.Fields(index).Number > 0 Then
                                'modifica per generare lista valore grappa
                                Dim stringaDescrizioni$ = splittedRow(index)
                                Dim puntatori() As String

                                Dim values As String = " "
                                ' A multiple field packs four-digit record numbers, e.g.
                                ' "00030012" refers to records 3 and 12, whose values are joined
                                ' after a leading space. A length not divisible by 4 yields a
                                ' single space.
                                If stringaDescrizioni.Length Mod 4 = 0 Then
                                    ReDim puntatori(stringaDescrizioni.Length \ 4 - 1)
                                    For i As Integer = 0 To stringaDescrizioni.Length \ 4 - 1
                                        puntatori(i) = stringaDescrizioni.Substring(i * 4, 4)
                                        values &= myTable.Parent.Item(myTable.Fields(index).ForeignTable).Records.Item(CInt(puntatori(i))).Value
                                    Next

                                End If
                                writer.WriteLine("<Value" & index.ToString & ">" & ToXml(values) & "</Value" & index.ToString & ">")
                            Else
                                ' An empty piece (now a space) or -1 means no reference and is
                                ' written as NULL.
                                If splittedRow(index) = " " OrElse CInt(splittedRow(index)) = -1 Then
                                    writer.WriteLine("<Value" & index.ToString & ">NULL</Value" & index.ToString & ">")
                                Else
                                    writer.WriteLine("<Value" & index.ToString & ">" & ToXml(myTable.Parent.Item(myTable.Fields(index).ForeignTable).Records.Item(CInt(splittedRow(index))).Value.ToString) & "</Value" & index.ToString & ">")
                                End If
                            End If
                        ElseIf (myTable.Fields(index).FieldsValues <> "") AndAlso myTable.Fields(index).FieldsValues <> "NULL" Then
                            Dim VetVoci As Array, vcVoce As String, i As Integer, Voce As String, Descrizione As String = ""
                            ' FieldsValues is a '|'-separated list of "code;description" entries,
                            ' e.g. with "0;No|1;Yes" the piece "1" becomes "Yes". If no code
                            ' matches, the description of the last entry is written. An entry
                            ' without ';' serves as both code and description.
                            VetVoci = myTable.Fields(index).FieldsValues.Split("|"c)
                            For Each vcVoce In VetVoci
                                i = InStr(vcVoce, ";")
                                Descrizione = Mid(vcVoce, i + 1)
                                If i > 0 Then Voce = Mid(vcVoce, 1, i - 1) Else Voce = Mid(vcVoce, i + 1)
                                If Voce = splittedRow(index) Then Exit For
                            Next
                            writer.WriteLine("<Value" & index.ToString & ">" & ToXml(Descrizione) & "</Value" & index.ToString & ">")
                        Else
                            writer.WriteLine("<Value" & index.ToString & ">" & ToXml(splittedRow(index)) & "</Value" & index.ToString & ">")
                        End If
                    Next
                    writer.WriteLine("</Record>")
                End If
            Next
            writer.WriteLine("</Records>")
            writer.WriteLine("</Archive>")
        Finally
            ' The file is closed even when writing fails, but it is opened for viewing only after
            ' a complete write.
            writer.Close()
        End Try
        Process.Start(FMain.FindFileAssociation("xml"), """" & Path.Combine(Application.StartupPath, "PrintArchive.xml") & """")
    End Sub

    ''' <summary>
    ''' Reads the scale serial, the scale version and the customer name for the table's database.
    ''' With several rows the last one wins, and both names are converted with CText.FromUnicode.
    ''' </summary>
    Private Sub getDetails()
        Dim mDm As DataManager = DataManager.getSingletonDataManager()
        Dim rst As System.Data.OleDb.OleDbDataReader
        rst = mDm.ExecuteQuery("SELECT SCALES.SCL_SN AS SCALENAME, SCALES.SCL_VERSION AS SCALEVERSION, CUSTOMERS.CST_NAME AS CUSTOMERNAME FROM CUSTOMERS INNER JOIN (SCALES INNER JOIN DATABASES ON SCALES.ID = DATABASES.ID_SCL) ON CUSTOMERS.ID = SCALES.ID_CST WHERE DATABASES.ID=" & myTable.IDDatabase.ToString & " ")
        Do While (rst.Read)
            scaleName = CText.FromUnicode(rst.Item("SCALENAME").ToString)
            scaleVersion = rst.Item("SCALEVERSION").ToString
            customerName = CText.FromUnicode(rst.Item("CUSTOMERNAME").ToString)
        Loop
        rst.Close()
    End Sub

    ''' <summary>
    ''' Example: "a&lt;b" becomes "a&amp;lt;b".
    ''' </summary>
    Private Function ToXml(ByVal str As String) As String
        ToXml = str
        For Each _xml_escape As CXmlEscape In XML_ESCAPE
            ToXml = ToXml.Replace(_xml_escape.Value, _xml_escape.Escape)
        Next
    End Function

End Class
