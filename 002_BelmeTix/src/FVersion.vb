' A dialog that shows the product name, the application version and the supported instruments,
' each with an optional picture and a "From" version line. Load fills the list from a sorted
' ScaleModels set, so list row i is Models(i), and both handlers rely on that mapping. Choosing an
' instrument reloads its picture and calls SetVersions to rebuild the versions list. mLastPicture
' is shared by both handlers so that an image already on screen is not loaded again.
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Windows.Forms
Imports System.IO
Imports System.Text

Public Class FVersion : Inherits Dallaza.FormSimpleDialog
    Private mModels As ScaleModels
    Private mLastPicture As String = ""
    Private Const DTXT_SUPPORTED_INSTRUMENTS As String = "Supported instruments"
    Private Const DTXT_INSTRUMENTS As String = "Instruments"
    Private Const DTXT_VERSIONS As String = "Versions"
    Private Const DTXT_FROMVERSION As String = "From"
    Private Const DTXT_SUPPORT As String = "Limited support"
#Region " Windows Forms Designer generated code "
    Public Sub New()

        MyBase.New()

        'El Diseñador de Windows Forms requiere esta llamada.
        InitializeComponent()

        'Agregar cualquier inicialización después de la llamada a InitializeComponent()

    End Sub

#End Region

    Private Sub FVersion_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim VersionApp As System.Version
        ' Each part starts with zeros, and Strings.Right then keeps a fixed width: version 1.2.5
        ' gives "01"→"1", "002"→"02" and "005"→"05", shown as "1.02.05".
        Dim VersionMajor As New StringBuilder("0")
        Dim VersionMinor As New StringBuilder("00")
        Dim VersionBuild As New StringBuilder("00")

        lblTitle.Text = Dallaza.Product.ProductName

        lblSupport.Visible = False

        LoadLanguage()

        ' Get the version information.
        VersionApp = New System.Version(Application.ProductVersion)
        VersionMajor.Append(VersionApp.Major.ToString)
        VersionMinor.Append(VersionApp.Minor.ToString)
        VersionBuild.Append(VersionApp.Build.ToString)

        lblVersion.Text = Strings.Right(VersionMajor.ToString, 1) & "." & _
                            Strings.Right(VersionMinor.ToString, 2) & "." & _
                            Strings.Right(VersionBuild.ToString, 2)

        lstInstruments.Columns.RemoveAt(1)
        lstInstruments.Items.Clear()
        mModels = New ScaleModels(False, False)
        ' Sorting before the list is filled keeps each row index equal to the index of its model.
        System.Array.Sort(mModels.Models)
        If mModels IsNot Nothing Then
            For i As Integer = 0 To mModels.Models.Length - 1
                Dim IsTranslated As Boolean = False
                Dim DefaultText As String = ""
                ' bucle de textos:
                For n As Integer = 0 To mModels.Models(i).Description.Length \ 2 - 1
                    ' An entry with no language, or one matching the current dictionary language,
                    ' is taken at once. An English entry is only kept as a fallback, so a matching
                    ' language found later still wins.
                    If mModels.Models(i).Description(0, n) = "" OrElse mModels.Models(i).Description(0, n).ToUpper(Globalization.CultureInfo.InvariantCulture) = FMain.Dictionary.Language.ToUpper(Globalization.CultureInfo.InvariantCulture) Then
                        lstInstruments.Items.Add(mModels.Models(i).Description(1, n))
                        IsTranslated = True
                        Exit For
                    ElseIf mModels.Models(i).Description(0, n).ToUpper(Globalization.CultureInfo.InvariantCulture) = "ENGLISH" Then
                        DefaultText = mModels.Models(i).Description(1, n)
                    End If
                Next n
                ' If nothing matched, an empty row is still added, so rows stay aligned with
                ' Models.
                If IsTranslated = False Then lstInstruments.Items.Add(DefaultText)
            Next
            lstInstruments.Items(0).Selected = True
            ' The first picture is loaded here and recorded in mLastPicture, so the selection
            ' handler will not load it again.
            If mModels.Models(0).Image <> "" AndAlso File.Exists(mModels.Models(0).Image) Then
                picInstrument.Load(mModels.Models(0).Image)
                mLastPicture = mModels.Models(0).Image
            End If
        End If

        SetVersions()
    End Sub

    Private Sub lstInstruments_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstInstruments.SelectedIndexChanged
        'Cargamos la imagen del instrumento correspondiente
        If lstInstruments.SelectedIndices.Count > 0 Then
            Dim Index As Integer = lstInstruments.SelectedIndices(0)
            If mModels.Models(Index).Image <> "" AndAlso File.Exists(mModels.Models(Index).Image) Then
                If mLastPicture <> mModels.Models(Index).Image Then 'Para evitar parpadeos
                    picInstrument.Load(mModels.Models(Index).Image)
                    mLastPicture = mModels.Models(Index).Image
                End If
                picInstrument.Visible = True
            Else
                ' mLastPicture is kept, so going back to the last shown model only makes the
                ' picture visible again.
                picInstrument.Visible = False
            End If
        End If

        SetVersions()
    End Sub

    ''' <summary>
    ''' Rebuilds the versions list for the selected model: one "From &lt;version&gt;" line when
    ''' FromVersion is set, and an empty list otherwise.
    ''' </summary>
    Private Sub SetVersions()
        lstVersions.Items.Clear()
        If lstInstruments.SelectedIndices.Count > 0 Then
            Dim Index As Integer = lstInstruments.SelectedIndices(0)
            Dim Name As String = mModels.Models(Index).Name

            If mModels.Models(Index).FromVersion <> "" Then
                Dim FText As String = FMain.Dictionary.GetText("TXT_FROMVERSION", DTXT_FROMVERSION)
                FText &= " " & mModels.Models(Index).FromVersion
                lstVersions.Items.Add(FText)
            End If

        End If
    End Sub


    ''' <summary>
    ''' Each caption is looked up by key, with the English constant passed alongside it.
    ''' </summary>
    Private Sub LoadLanguage()
        Me.Text = FMain.Dictionary.GetText("TXT_SUPPORTED_INSTRUMENTS", DTXT_SUPPORTED_INSTRUMENTS)
        ColumnHeader1.Text = FMain.Dictionary.GetText("TXT_INSTRUMENTS", DTXT_INSTRUMENTS)
        ColumnHeader3.Text = FMain.Dictionary.GetText("TXT_VERSIONS", DTXT_VERSIONS)
        lblSupport.Text = "(*) " & FMain.Dictionary.GetText("TXT_SUPPORT", DTXT_SUPPORT)
    End Sub
End Class
