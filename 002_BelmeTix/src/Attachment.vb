' Keeps one file attachment for a scale: its metadata row in the ATTACHMENT table, linked through
' ATT_SCL, and its raw bytes in ATT_FILEDATA. Save reads a disk file at FilePath, takes the name,
' extension and size from it, writes the metadata with an INSERT or UPDATE, and then stores the
' bytes with a separate parameterised command. SaveFile streams the stored bytes back to a disk
' path. OpenAttachment joins the two: it extracts to a temp file, runs the associated program,
' waits for it to exit, and saves again if the file changed. ListItem, Node and Menu build the UI
' entries, and the menu handlers route to OpenAttachment and SaveFile.
Imports System.Data.OleDb
Imports Dallaza
Imports System.Globalization
Imports System.IO


Public Class Attachment
    Inherits Base

    Private Const DTXT_OPEN_ATTACHMENT As String = "Open attachment"
    Private Const DTXT_SAVE_ATTACHMENT As String = "Save attachment"
    Private Const DTXT_SAVE_ATT_CHANGES As String = "Save the modified file?"
    Private Const DTXT_ATTACHMENT_BIGDESC As String = "Attachment file name too long. Allowed 50 characters maximum." & vbCrLf & "Change the name?"
    Private Const DTXT_ATTACHMENT_NEWNAME As String = "New attachment name"


    Private mID As Integer = 0
    Private mDescription As String = ""
    Private mSize As Integer = 0
    Private mType As String = ""
    ''' <summary>
    ''' Defaults to construction time, but Save overwrites it with the current time unless the
    ''' caller passes setdate.
    ''' </summary>
    Private mDateTime As Date = DateTime.Now
    Private mFilePath As String = ""
    ''' <summary>
    ''' Stays Nothing until set, and Save with the default scale_id reads mScale.ID, so a scale must
    ''' be assigned before that call.
    ''' </summary>
    Private mScale As Scale = Nothing
    Private mSmallIcon As Icon
    Private mBIgIcon As Icon

    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Public Overrides ReadOnly Property IDChild() As Integer
        Get
            Return mID
        End Get
    End Property

    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal Value As String)
            mDescription = Value
        End Set
    End Property

    Public Property Size() As Integer
        Get
            Return mSize
        End Get
        Set(ByVal Value As Integer)
            mSize = Value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return mType
        End Get
        Set(ByVal Value As String)
            mType = Value
        End Set
    End Property

    Public Property AttDateTime() As Date
        Get
            Return mDateTime
        End Get
        Set(ByVal Value As Date)
            mDateTime = Value
        End Set
    End Property

    Public Property FilePath() As String
        Get
            Return mFilePath
        End Get
        Set(ByVal Value As String)
            mFilePath = Value
        End Set
    End Property

    Public Property AttScale() As Scale
        Get
            Return mScale
        End Get
        Set(ByVal Value As Scale)
            mScale = Value
        End Set
    End Property

    Public Property SmallIcon() As Icon
        Get
            Return mSmallIcon
        End Get
        Set(ByVal Value As Icon)
            mSmallIcon = Value
        End Set
    End Property

    Public Property BigIcon() As Icon
        Get
            Return mBIgIcon
        End Get
        Set(ByVal Value As Icon)
            mBIgIcon = Value
        End Set
    End Property


    ''' <summary>
    ''' Builds three cells (name, date-time, size) in the order of the columns made by
    ''' Attachments.CompileColumnHeader, and tags the item with this object so handlers can recover
    ''' it.
    ''' </summary>
    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As ListViewItem
        Get
            Dim retItem As New ListViewItem

            retItem.Text = mDescription
            retItem.SubItems.Add(mDateTime.ToShortDateString & " " & mDateTime.ToShortTimeString)
            Dim sz As Integer = mSize
            Dim txt As String
            ' Sizes are rounded to the nearest unit by adding half a unit before integer division:
            ' 1023 stays "1023 B", 1536 gives (1536+512)\1024 = "2 kB", and 1,572,864 gives
            ' (1,572,864+524,288)\1,048,576 = "2 MB".
            If sz < 1024 Then
                txt = sz.ToString & " B"
            ElseIf sz < 1024 * 1024 Then
                sz += 512
                sz \= 1024
                txt = sz.ToString & " kB"
            Else
                sz += 1024 * 512
                sz \= (1024 * 1024)
                txt = sz.ToString & " MB"
            End If
            retItem.SubItems.Add(txt)
            ' Icons are looked up again on each call and cached in the fields; index -1 is used
            ' only when both sizes are found, and any lookup failure falls back to the fixed image
            ' index 13.
            Try
                Me.mSmallIcon = FileTypes.FileTypes.GetIcon(Me.mType, True)
                Me.mBIgIcon = FileTypes.FileTypes.GetIcon(Me.mType, False)
                If ((Not (Me.mSmallIcon) Is Nothing) _
                            AndAlso (Not (Me.mBIgIcon) Is Nothing)) Then
                    retItem.ImageIndex = -1
                Else
                    retItem.ImageIndex = 13
                End If
            Catch
                retItem.ImageIndex = 13
            End Try
            retItem.Tag = Me

            Return retItem
        End Get
    End Property

    ''' <summary>
    ''' Uses the same icon rule as ListItem, applied to both the normal and the selected image.
    ''' </summary>
    Public Overrides ReadOnly Property Node() As TreeNode
        Get
            Dim retNode As New TreeNode(mDescription)

            retNode.Tag = Me
            Try
                Me.mSmallIcon = FileTypes.FileTypes.GetIcon(Me.mType, True)
                Me.mBIgIcon = FileTypes.FileTypes.GetIcon(Me.mType, False)
                If ((Not (Me.mSmallIcon) Is Nothing) _
                            AndAlso (Not (Me.mBIgIcon) Is Nothing)) Then
                    retNode.ImageIndex = -1
                    retNode.SelectedImageIndex = -1
                Else
                    retNode.ImageIndex = 13
                    retNode.SelectedImageIndex = 13
                End If
            Catch
                retNode.ImageIndex = 13
                retNode.SelectedImageIndex = 13
            End Try

            Return retNode
        End Get
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal id As Integer, ByVal scale As Scale, ByVal description As String, ByVal size As Integer, _
        ByVal type As String, ByVal datetime As DateTime, ByVal filepath As String)
        MyBase.New()

        mID = id
        mScale = scale
        mDescription = description
        mSize = size
        mType = type
        mDateTime = datetime
        mFilePath = filepath
    End Sub

    ''' <summary>
    ''' Editing an attachment means opening it in its associated program.
    ''' </summary>
    Public Overrides Function [EditItem]() As Boolean
        OpenAttachment()
    End Function

    ''' <summary>
    ''' Returns False without touching the database when there is no readable file or the user gives
    ''' up on renaming. It throws when the metadata command fails, and returns False when only the
    ''' byte upload fails, in which case the metadata row is already written.
    ''' </summary>
    Public Function Save(Optional ByVal scale_id As Integer = -1, Optional ByVal dm As DataManager = Nothing, _
                         Optional ByVal setdate As Boolean = False, Optional ByVal datetm As Date = Nothing) As Boolean
        If (mFilePath = "" OrElse Not IO.File.Exists(mFilePath)) Then Return False
        Dim sFile As New FileStream(mFilePath, FileMode.Open, FileAccess.Read)
        Dim bFile As New BinaryReader(sFile)
        Dim data() As Byte = bFile.ReadBytes(CInt(sFile.Length))
        bFile.Close()
        mSize = data.Length

        ' Splits on both separators, so "C:\docs\report.v2.pdf" gives description "report.v2.pdf"
        ' and type "pdf"; a name with no dot gets an empty type.
        Dim p() As String = mFilePath.Split("\"c, "/"c)
        mDescription = p(p.Length - 1)
        p = mDescription.Split("."c)
        mType = CStr(IIf(p.Length > 1, p(p.Length - 1), ""))

        ' Names over 50 characters are not accepted: the user is asked until the name fits, and
        ' answering No or entering an empty name returns False. The type keeps the extension of
        ' the original file even after a rename.
        Do While (mDescription.Length > 50)
            Dim strMessage As String = FMain.Dictionary.GetText("TXT_ATTACHMENT_BIGDESC", DTXT_ATTACHMENT_BIGDESC)
            Dim strNewName As String = FMain.Dictionary.GetText("TXT_ATTACHMENT_NEWNAME", DTXT_ATTACHMENT_NEWNAME)
            If (MessageBox.Show(strMessage, Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                mDescription = InputBox(strNewName, Product.ProductName, mDescription)
                If (mDescription = "") Then Return False
            Else
                Return False
            End If
        Loop

        Dim mySQL As String
        Dim data_manager As DataManager
        If dm Is Nothing Then
            data_manager = DataManager.getSingletonDataManager()
        Else
            data_manager = dm
        End If

        Dim sclid As Integer
        ' A negative scale_id, the default, means "use the attached scale".
        If scale_id < 0 Then
            sclid = mScale.ID
        Else
            sclid = scale_id
        End If

        If Not setdate Then
            mDateTime = DateTime.Now
        Else
            mDateTime = datetm
        End If

        ' The date is always written in en-US month/day order inside # delimiters, so the literal
        ' does not change with the user's regional settings.
        Dim strDate As String = mDateTime.ToString("MM/dd/yyyy HH:mm", New CultureInfo("en-US"))
        ' ID 0 marks an attachment with no row yet. After the INSERT, the highest ID in the table
        ' is read back and taken as this row's key.
        If (mID = 0) Then
            mySQL = "INSERT INTO ATTACHMENT " & _
                "(" & _
                    "ATT_DESCRIPTION, " & _
                    "ATT_SCL, " & _
                    "ATT_SIZE, " & _
                    "ATT_TYPE, " & _
                    "ATT_DATETIME" & _
                ") VALUES ( " & _
                    "'" & data_manager.FormatSQL(CText.ToUnicode(mDescription)) & "'," & _
                    sclid.ToString & "," & _
                    mSize.ToString & "," & _
                    "'" & data_manager.FormatSQL(CText.ToUnicode(mType)) & "', " & _
                    "#" & strDate & "#" & _
                ") "

            If (data_manager.ExecuteCommand(mySQL)) Then
                mID = CInt(data_manager.ExecuteScalar("SELECT Max(ID) as MAXID From ATTACHMENT"))
            Else
                Throw New Exception("Cannot Save Data!" & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        Else
            mySQL = "UPDATE " & _
                "ATTACHMENT SET " & _
                    "ATT_DESCRIPTION = '" & data_manager.FormatSQL(CText.ToUnicode(mDescription)) & "', " & _
                    "ATT_SCL = " & sclid.ToString & ", " & _
                    "ATT_SIZE = " & mSize.ToString & ", " & _
                    "ATT_TYPE = '" & data_manager.FormatSQL(CText.ToUnicode(mType)) & "', " & _
                    "ATT_DATETIME = #" & strDate & "#" & _
                " WHERE " & _
                    "ID = " & mID.ToString

            If Not (data_manager.ExecuteCommand(mySQL)) Then
                Throw New Exception("Cannot Save Data!" & vbCrLf & "(" & DataManager.DBErrorMessage & ")" & vbCrLf)
            End If
        End If

        ' The bytes go in as a binary parameter after the row exists, because the UPDATE needs
        ' mID, which is known only after the INSERT.
        Try
            Dim cmdFile As New OleDbCommand("UPDATE ATTACHMENT SET ATT_FILEDATA = @file WHERE ID = " & mID.ToString(), data_manager.Connection())
            cmdFile.Parameters.Add("@file", OleDbType.Binary).Value = data
            cmdFile.ExecuteNonQuery()

        Catch ex As Exception
            Return False
        End Try

        ' The scale's customer date is refreshed only when the default data manager was used and
        ' the row still belongs to the attached scale.
        If dm Is Nothing AndAlso Not mScale Is Nothing AndAlso mScale.ID = sclid Then
            mScale.UpdateCustomerDate()
        End If

        Return True
    End Function

    Public Overrides ReadOnly Property Menu(Optional ByVal multi As Boolean = False) As ContextMenu
        Get
            ' Open and save are offered only for a single selection; a multi-selection gets no
            ' menu.
            If Not multi Then
                Dim newMenu As New ContextMenu()

                newMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_OPEN_ATTACHMENT", DTXT_OPEN_ATTACHMENT), New EventHandler(AddressOf m_MenuOpen_Click))
                newMenu.MenuItems.Add(FMain.Dictionary.GetText("TXT_SAVE_ATTACHMENT", DTXT_SAVE_ATTACHMENT), New EventHandler(AddressOf m_MenuSave_Click))

                Return newMenu

            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The temp file is named after Description, so an older file with that name is deleted first
    ''' and SaveFile recreates it from the database.
    ''' </summary>
    Private Sub OpenAttachment()
        Dim fp As String = System.IO.Path.GetTempPath & Me.Description
        Try
            If System.IO.File.Exists(fp) Then
                System.IO.File.Delete(fp)
            End If
            If Me.SaveFile(fp) Then

                Dim fi As New FileInfo(fp)
                ' The write time before launch is the baseline for deciding later whether the
                ' external program changed the file.
                Dim FmoDate As Date = fi.LastWriteTime

                ' Now, launch the application associated with EXT (Mono's shell execute runs no document)
                Dim pr As System.Diagnostics.Process = System.Diagnostics.Process.Start(FMain.FindFileAssociation(mType), """" & fp & """")
                If Not pr Is Nothing Then
                    ' The main form is disabled, and events are pumped until the launched process
                    ' exits, so the UI stays responsive but cannot be used during editing. The
                    ' one-second sleep comes first.
                    nFMain.EnableForm = False
                    System.Threading.Thread.Sleep(1000)
                    Do While Not pr.HasExited
                        System.Windows.Forms.Application.DoEvents()
                    Loop
                    nFMain.EnableForm = True

                    fi = New FileInfo(fp)
                    Dim FmnDate As Date = fi.LastWriteTime
                    ' A newer write time plus the user's confirmation triggers a save from the
                    ' temp path. Save then re-reads the file and updates this same row, because
                    ' mID is already set.
                    If FmnDate > FmoDate AndAlso MessageBox.Show(nFMain, FMain.Dictionary.GetText("TXT_SAVE_ATT_CHANGES", DTXT_SAVE_ATT_CHANGES), Product.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                        mFilePath = fp
                        If Not Save() Then Throw New Exception("Cannot Save Data!")
                    End If
                    ' Toggling TopMost brings the main form back in front of the program that has
                    ' just closed.
                    nFMain.TopMost = True
                    nFMain.Focus()
                    nFMain.TopMost = False
                    Try
                        System.IO.File.Delete(fp)
                    Catch
                        'do nothing
                    End Try

                End If

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The form is re-enabled here too, so an error after launch does not leave it
            ' disabled.
            nFMain.EnableForm = True
        End Try
    End Sub

    Private Sub m_MenuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        OpenAttachment()
    End Sub

    ''' <summary>
    ''' Suggests the stored name as the file name; SaveFile shows its own errors, so the result is
    ''' not checked.
    ''' </summary>
    Private Sub m_MenuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sd As New SaveFileDialog
        sd.FileName = mDescription
        If sd.ShowDialog() = DialogResult.OK Then
            SaveFile(sd.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Streams the stored bytes to filepath in chunks, creating or overwriting the file. It returns
    ''' True on success, and on any error it shows the message and returns False.
    ''' </summary>
    Public Function SaveFile(ByVal filepath As String, Optional ByVal dm As DataManager = Nothing) As Boolean

        Dim data_manager As DataManager
        If dm Is Nothing Then
            data_manager = DataManager.getSingletonDataManager()
        Else
            data_manager = dm
        End If

        Dim reader As OleDbDataReader = Nothing
        Dim stream As FileStream = Nothing
        Dim writer As BinaryWriter = Nothing
        Dim buffer(1000) As Byte
        Dim bytesRead As Integer

        Try
            Dim cmdFile As New OleDbCommand("SELECT ATT_FILEDATA FROM ATTACHMENT WHERE ID = " & mID.ToString(), data_manager.Connection())
            ' SequentialAccess makes the reader deliver the column as a stream, so the bytes are
            ' pulled with GetBytes at increasing offsets rather than read whole. If no row matches
            ' mID, GetBytes fails and the error is shown.
            reader = cmdFile.ExecuteReader(CommandBehavior.SequentialAccess)
            reader.Read()
            stream = New FileStream(filepath, FileMode.Create, FileAccess.Write)
            writer = New BinaryWriter(stream)
            Dim startIndex As Integer = 0
            Do
                ' Each pass asks for up to 1000 bytes from startIndex; a zero count means the end
                ' of the data and ends the loop.
                bytesRead = CInt(reader.GetBytes(0, startIndex, buffer, 0, 1000))
                If bytesRead = 0 Then Exit Do
                writer.Write(buffer, 0, bytesRead)
                startIndex += bytesRead
            Loop

            Return True

        Catch ex As Exception
            MessageBox.Show(ex.Message, Product.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            If Not writer Is Nothing Then
                writer.Close()
            End If
            If Not stream Is Nothing Then
                stream.Close()
            End If
            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try

        Return False
    End Function

End Class
