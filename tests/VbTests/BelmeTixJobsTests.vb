Imports System.IO
Imports System.Reflection
Imports BelmeTix
Imports Xunit

''' <summary>
''' 002_BelmeTix's jobs on a database made from its schema (SQL/BelmeTix.sql, a synchronized one),
''' named in Configuration.xml beside the program, with emptydb.md beside it as the program's
''' template: the main window's tree, customers and scales saved, read back and deleted, and
''' customers exported to a new file and imported back.
''' </summary>
Public Class BelmeTixJobsTests
    Implements IDisposable

    Private ReadOnly mDatabase As String = Path.Combine(Path.GetTempPath(), "belmetix_jobs_" & Guid.NewGuid().ToString("N") & ".mdb")
    Private ReadOnly mExport As String = Path.Combine(Path.GetTempPath(), "belmetix_export_" & Guid.NewGuid().ToString("N") & ".mdb")
    Private ReadOnly mTemplate As String = Path.Combine(Application.StartupPath, "emptydb.md")
    Private ReadOnly mMain As FMain
    Private mHost As Form

    Public Sub New()
        BelmeTixDatabaseTests.CreateDatabase(mTemplate).Close()
        File.Copy(mTemplate, mDatabase)
        Dim cfg As New Dallaza.Configuration With {.DatabasePath = mDatabase}
        cfg.SerializeConfiguration()
        ' The shared DataManager opens the database of Configuration.xml anew, and the model
        ' classes reach the main window through MMain.nFMain, as after MMain.Main.
        GetType(DataManager).GetMethod("ReconnectDb", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        mMain = New FMain
        GetType(FMain).Assembly.GetType("BelmeTix.MMain").GetField("nFMain").SetValue(Nothing, mMain)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' No window is left open: on Mono, disposing a WebBrowser stops those still open.
        If mHost IsNot Nothing Then mHost.Dispose()
        mMain.Dispose()
        If DataManager.DM IsNot Nothing Then DataManager.DM.Close()
        For Each f As String In {Path.Combine(Application.StartupPath, "Configuration.xml"), mTemplate, mDatabase, mExport}
            File.Delete(f)
        Next
    End Sub

    ''' <summary>
    ''' The main window's body as FMain starts it: UData reads the configuration when it loads,
    ''' then gets its father and texts, and reads the customers and the tree from the database.
    ''' </summary>
    Private Function StartBodyAndReadTree() As TreeNode
        mHost = New Form
        Dim body As New UData With {.Dock = DockStyle.Fill}
        mHost.Controls.Add(body)
        mHost.Show()
        body.MyFather = mMain
        body.Dictionary = FMain.Dictionary
        body.Initialize()
        body.RefreshTVData()
        Return FindTree(body).Nodes(0)
    End Function

    Private Shared Function FindTree(ByVal c As Control) As TreeView
        For Each child As Control In c.Controls
            If child.Name = "TVData" Then Return DirectCast(child, TreeView)
            Dim found As TreeView = FindTree(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>Answers the next file dialog: path in its file name box, then its Open or Save button.</summary>
    Friend Shared Sub AnswerFileDialog(ByVal path As String)
        Dim t As New Timer With {.Interval = 700}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               Dim dialog As Form = Application.OpenForms.Cast(Of Form).Last()
                               Dim controls As Control() = AllControls(dialog).ToArray()
                               controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                               controls.OfType(Of Button).First(Function(c) {"Open", "Save"}.Contains(c.Text.Replace("&", ""))).PerformClick()
                           End Sub
        t.Start()
    End Sub

    Private Shared Function AllControls(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(child) {child}.Concat(AllControls(child)))
    End Function

    Private Function Scalar(ByVal file As String, ByVal sql As String) As Object
        Dim dm As New DataManager(file)
        Try
            Return dm.ExecuteScalar(sql)
        Finally
            dm.Close()
        End Try
    End Function

    <Fact>
    Public Sub UData_TreeHoldsTheDatabasesCustomersByName()
        Assert.True((New Customer With {.Name = "Beta"}).Save(Nothing, False))
        Assert.True((New Customer With {.Name = "Alpha"}).Save(Nothing, False))
        Dim root As TreeNode = StartBodyAndReadTree()
        Assert.Equal("CUSTOMERS", root.Text)
        Assert.Equal({"Alpha", "Beta"}, root.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
    End Sub

    ''' <summary>DataManager's own constructor opens the file of Configuration.xml.</summary>
    <Fact>
    Public Sub DataManager_OpensTheDatabaseOfTheConfiguration()
        Dim cfg As Dallaza.Configuration = Dallaza.Configuration.DeSerializeConfiguration()
        Dim dm As New DataManager()
        Assert.Equal(cfg(DataManager.UseJetOleDbProvider), dm.ConnectionString)
        Assert.EndsWith(mDatabase, dm.ConnectionString)
        Assert.True(dm.ExecuteCommand("INSERT INTO CUSTOMERS (CST_NAME) VALUES ('Gamma')"))
        dm.Close()
        Assert.Equal("Gamma", Scalar(mDatabase, "SELECT CST_NAME FROM CUSTOMERS"))
    End Sub

    <Fact>
    Public Sub CustomerAndScale_SavedReadBackAndDeleted()
        Dim c As New Customer With {.Name = "Acme", .Location = "Milano"}
        Assert.True(c.Save())
        Dim s As New Scale With {.SN = "Platform 1", .SerialNumber = "SN-1", .IDCST = c.ID, .Notes = "Line 2"}
        Assert.True(s.Save())

        Dim back As Customer = New Customers(New DataManager()).Items.Cast(Of Customer).Single()
        Assert.Equal({"Acme", "Milano"}, {back.Name, back.Location})
        Dim scales As Scale() = back(Nothing).Cast(Of Scale).ToArray()
        Assert.Equal({"Platform 1", "SN-1", "Line 2"}, {scales(0).SN, scales(0).SerialNumber, scales(0).Notes})

        back.DeleteItem(scales(0).ID, False)
        Assert.Equal(0L, CLng(Scalar(mDatabase, "SELECT Count(*) FROM SCALES")))
        Dim all As New Customers(New DataManager())
        Assert.True(all.DeleteItem(c.ID, False))
        Assert.Equal(0L, CLng(Scalar(mDatabase, "SELECT Count(*) FROM CUSTOMERS")))
    End Sub

    ''' <summary>In a synchronized database a deleted customer stays, marked deleted.</summary>
    <Fact>
    Public Sub Customer_DeletedInASynchronizedDatabaseIsOnlyMarked()
        Dim c As New Customer With {.Name = "Acme"}
        Assert.True(c.Save(Nothing, False))
        Dim all As New Customers(New DataManager())
        Assert.True(all.SetAsDeleted(c.ID))
        Assert.True(New Customers(New DataManager()).Items.Cast(Of Customer).Single().Deleted)
        Assert.Equal(1L, CLng(Scalar(mDatabase, "SELECT Count(*) FROM CUSTOMERS WHERE CST_DELETED")))
    End Sub

    <Fact>
    Public Sub Customers_ExportedToANewFileAndImportedBack()
        Dim c As New Customer With {.Name = "Acme", .Phone = "+39 02 1234"}
        Assert.True(c.Save())
        Assert.True((New Scale With {.SN = "Platform 1", .IDCST = c.ID}).Save())
        Dim custs As New Collection
        custs.Add(c)

        AnswerFileDialog(mExport)
        Assert.True(Customers.ExportItems(custs))
        Assert.Equal("Acme", Scalar(mExport, "SELECT CST_NAME FROM CUSTOMERS"))
        Assert.Equal("Platform 1", Scalar(mExport, "SELECT SCL_SN FROM SCALES"))

        ' The import compares the file's version with Application.ProductVersion, which is the
        ' entry assembly's: it runs in an AppDomain without one, where it is BelmeTix's.
        Dim domain As AppDomain = AppDomain.CreateDomain("import", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim runner As ImportRunner = CType(domain.CreateInstanceAndUnwrap(GetType(ImportRunner).Assembly.FullName, GetType(ImportRunner).FullName), ImportRunner)
            Assert.True(runner.Import(mExport))
        Finally
            AppDomain.Unload(domain)
        End Try
        Assert.Equal(2L, CLng(Scalar(mDatabase, "SELECT Count(*) FROM CUSTOMERS WHERE CST_NAME = 'Acme' AND CST_PHONE = '+39 02 1234'")))
        Assert.Equal(2L, CLng(Scalar(mDatabase, "SELECT Count(*) FROM SCALES WHERE SCL_SN = 'Platform 1'")))
    End Sub

End Class

''' <summary>Customers.ImportItem from the file of Configuration.xml's database.</summary>
Public Class ImportRunner
    Inherits MarshalByRefObject

    Public Function Import(ByVal file As String) As Boolean
        GetType(FMain).Assembly.GetType("BelmeTix.MMain").GetField("nFMain").SetValue(Nothing, New FMain)
        BelmeTixJobsTests.AnswerFileDialog(file)
        Return New Customers(New DataManager()).ImportItem()
    End Function

End Class
