Imports System.IO
Imports BelmeTix
Imports Xunit

''' <summary>
''' 002_BelmeTix's own rules: text in the database and in the instrument's code page (CText), the
''' setup's values as hex bytes (ByteAsciiEncoding) and the checksum of its S-records.
''' </summary>
Public Class BelmeTixTests

    <Fact>
    Public Sub CText_DatabaseTextSpellsCharactersPastLatin1AsNumbers()
        Dim text As String = "Ωmega &#65; é " & Char.ConvertFromUtf32(&H1F600)
        Dim stored As String = CText.ToUnicode(text)
        Assert.Equal("&#937;mega &#38;#65; é &#128512;", stored)
        Assert.Equal(text, CText.FromUnicode(stored))
    End Sub

    <Fact>
    Public Sub CText_InstrumentTextIsOneByteACharacterOfItsCodePage()
        Dim bytes As String = CText.ToCodePage("Жук", 1251)
        Assert.Equal(ChrW(&HC6) & ChrW(&HF3) & ChrW(&HEA), bytes)
        Assert.Equal("Жук", CText.CodePageToUnicode(bytes, 1251))
        Assert.Equal("Жук", CText.ToCodePage("Жук", 0))
    End Sub

    <Fact>
    Public Sub ByteAsciiEncoding_NumbersLowByteFirstWithAddvalAndSign()
        Assert.Equal("34120000", ByteAsciiEncoding.NumberToBytes(&H1234, 4))
        Assert.Equal(&H1234L, ByteAsciiEncoding.BytesToNumber("34120000", ""))
        Assert.Equal("09", ByteAsciiEncoding.NumberToBytes(10, 1, "1"))
        Assert.Equal(10L, ByteAsciiEncoding.BytesToNumber("09", "1"))
        Assert.Equal("FEFF", ByteAsciiEncoding.NumberToBytes(-2, 2))
        Assert.Equal(-2L, ByteAsciiEncoding.BytesToNumber("FEFF", "", True))
    End Sub

    <Fact>
    Public Sub ByteAsciiEncoding_BitsUnderAMask()
        Assert.Equal("48", ByteAsciiEncoding.BitToBytes(3, &H30))
        Assert.Equal(3, ByteAsciiEncoding.BytesToBit("34", &H30, ""))
    End Sub

    <Fact>
    Public Sub ByteAsciiEncoding_FloatsAndDoubles()
        Assert.Equal("0000C03F", ByteAsciiEncoding.FloatDoubleToBytes("1.5", 4))
        Assert.Equal(-1.5, ByteAsciiEncoding.BytesToFloatNumber(ByteAsciiEncoding.FloatDoubleToBytes("-1.5", 4)))
        Assert.Equal("0000000000000440", ByteAsciiEncoding.FloatDoubleToBytes("2.5", 8))
        Assert.Equal(-2.5, ByteAsciiEncoding.BytesToDoubleNumber(ByteAsciiEncoding.FloatDoubleToBytes("-2.5", 8)))
        Assert.Equal(5000000000.0, ByteAsciiEncoding.BytesToDoubleNumber(ByteAsciiEncoding.FloatDoubleToBytes("5000000000", 8)))
        ' A culture that writes decimals with "," and groups with "." reads "1.5" as 1.5 too.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal("0000C03F", ByteAsciiEncoding.FloatDoubleToBytes("1.5", 4))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' A header's text is 48 characters after its 2-character height; writing it leaves the next
    ''' header's height as it was.
    ''' </summary>
    <Fact>
    Public Sub DFW_HeaderTextKeepsTheNextHeadersHeight()
        Dim d As New DFW(New String("0"c, 1500))
        d.HeaderHeight(2) = 1
        d(1) = "ABC"
        Assert.Equal(1, d.HeaderHeight(2))
        Assert.Equal(1500, d.SetupString.Length)
    End Sub

    <Fact>
    Public Sub ByteAsciiEncoding_TextOneByteACharacter()
        Assert.Equal("414200", ByteAsciiEncoding.StringToBytes("AB", 3))
        Assert.Equal("AB", ByteAsciiEncoding.BytesToString("4142"))
    End Sub

    ''' <summary>
    ''' SaveElement writes each S2 line anew with CheckSumMot's checksum: 255 less the low byte of
    ''' the sum of the count, address and data bytes (08+01+02+03+04 = 12h, so EDh).
    ''' </summary>
    <Fact>
    Public Sub CheckSumMot_OfTheSetupsSRecords()
        Dim s As New Setup With {.Value = "S20800000001020304FF" & vbCrLf}
        Assert.True(s.SaveElement())
        Assert.Equal("S20800000001020304ED" & vbCrLf, s.Value)
        ' A last record without CRLF leaves the setup as it was.
        s.Value = "S20800000001020304ED" & vbCrLf & "S20800000401020304E9"
        Assert.False(s.SaveElement())
        Assert.Equal("S20800000001020304ED" & vbCrLf & "S20800000401020304E9", s.Value)
    End Sub

End Class

''' <summary>
''' DataManager with the System.Data.OleDb stand-in, on a database made from 002's schema
''' (SQL/BelmeTix.sql) and named in Configuration.xml beside the program, running the Jet SQL that
''' the model classes write; and the transfer dialog, whose formats keep their rows there.
''' </summary>
Public Class BelmeTixDatabaseTests
    Implements IDisposable

    Private ReadOnly mDatabase As String = Path.Combine(Path.GetTempPath(), "belmetix_" & Guid.NewGuid().ToString("N") & ".mdb")

    ''' <summary>
    ''' A new database made from 002's schema, left open for the caller's rows.
    ''' </summary>
    Friend Shared Function CreateDatabase(ByVal database As String) As DataManager
        File.WriteAllBytes(database, New Byte() {})
        Dim dm As New DataManager(database)
        Dim schema As String = String.Join(vbLf, File.ReadAllLines(Path.Combine(Application.StartupPath, "BelmeTix.sql")).Where(Function(l) Not l.TrimStart().StartsWith("--")))
        For Each statement As String In schema.Split(";"c).Where(Function(s) s.Trim() <> "")
            dm.ExecuteCommand(statement)
            Assert.Equal("", DataManager.DBErrorMessage)
        Next
        Return dm
    End Function

    Public Sub New()
        CreateDatabase(mDatabase).Close()
        Dim cfg As New Dallaza.Configuration With {.DatabasePath = mDatabase}
        cfg.SerializeConfiguration()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If DataManager.DM IsNot Nothing Then DataManager.DM.Close()
        File.Delete(Path.Combine(Application.StartupPath, "Configuration.xml"))
        File.Delete(mDatabase)
    End Sub

    <Fact>
    Public Sub Customer_SavedAndRetrievedWithQuotesDatesAndUnicode()
        Dim c As New Customer With {.Name = "O'Neil Ωmega", .Country = "Ελλάδα", .CreationDate = #3/5/2024 2:07:00 PM#, .UpdateDate = #12/31/2024 11:59:00 PM#}
        Assert.True(c.Save(Nothing, False))
        Assert.Equal(1, c.ID)
        Dim back As Customer = Customer.Retrieve(c.ID)
        Assert.Equal("O'Neil Ωmega", back.Name)
        Assert.Equal("Ελλάδα", back.Country)
        Assert.Equal(c.CreationDate, back.CreationDate)
        Assert.Equal(c.UpdateDate, back.UpdateDate)
        Assert.Null(Customer.Retrieve(2))
    End Sub

    <Fact>
    Public Sub PrintVector_DeleteRowsRemovesItsRowsOnly()
        For Each row As PrintRow In {New PrintRow(7, 0, 1, 27, ""), New PrintRow(7, 1, 1, 300, ""), New PrintRow(8, 0, 2, 13, "")}
            Assert.True(row.Save())
        Next
        Dim pv As New PrintVector With {.ID = 7}
        pv.DeleteRows()
        Dim dm As New DataManager(mDatabase)
        Assert.Equal(1, CInt(dm.ExecuteScalar("SELECT Count(*) FROM [ROWS]")))
        Assert.Null(dm.ExecuteQuery("SELECT * FROM NOROWS"))
        Assert.NotEqual("", DataManager.DBErrorMessage)
        dm.Close()
    End Sub

    ''' <summary>
    ''' The transfer dialog's timer reads the selected format from the instrument once (a format
    ''' never written is its end row, 300), then enables OK, which a click here presses.
    ''' </summary>
    <Fact>
    Public Sub FRxTxAll_TimerReceivesTheSelectedFormatThenEnablesOk()
        FMain.CommunicationPort = InstrumentsTests.Connect(New StandIn.Instrument)
        Try
            Dim pvs As New PrintVectors
            pvs.Add(New PrintVector With {.ID = 1, .Scale = New Scale, .Name = "Ticket", .Number = 5})
            Dim f As New FRxTxAll("", "Print format", "", "Receiving print format {0}...", "", False)
            Dim click As New Timer With {.Interval = 100, .Enabled = True}
            Dim deadline As Date = Now.AddSeconds(30)
            AddHandler click.Tick, Sub()
                                       Dim ok As Button = CType(f.AcceptButton, Button)
                                       If ok.Enabled AndAlso pvs.ReceivedItem(1) IsNot Nothing Then
                                           ok.PerformClick()
                                       ElseIf Now > deadline Then
                                           f.Close()
                                       End If
                                   End Sub
            Assert.True(f.ReceiveSelected(pvs))
            click.Dispose()
            Assert.Equal(5, pvs.ReceivedItem(1).Number)
            Assert.Equal(300, pvs.ReceivedItem(1).PrintRows(0).Value)
            Assert.Null(pvs.ReceivedItem(2))
        Finally
            FMain.CommunicationPort = Nothing
        End Try
    End Sub

End Class
