'===============================================================================
'  Module : FAlibiFields.vb
'
'  Form to set alibi memory fields printout
'
'-------------------------------------------------------------------------------

Public Class FAlibiFields

    '------------------------------------------------------------ DICTIONARY CONSTANT
    Private Const DTXT_WC_ALIBIFLDS_HEAD = "Alibi memory print fields"
    Private Const DTXT_WC_ALIBIFLDS_TITLE = "Printed fields when hot key pressed"
    ''' <summary>
    ''' Shown in the form when the dictionary has no translation for the key; it documents the
    ''' single-letter codes and the doubling rule that ShowExample and FormatPid apply.
    ''' </summary>
    Private Const DTXT_WC_ALIBIFLDS_LEGEND = "S: scale" & vbCrLf & "G: gross" & vbCrLf & "T: tare" & vbCrLf & "K: tare type" & _
                                             vbCrLf & "U: unit" & vbCrLf & "P: alibi memory PID" & vbCrLf & "To insert one of the listed characters insert 2 of them" & vbCrLf & "(ex. GG to insert the character G)"
    Private Const DTXT_WC_ALIBIFLDS = "Fields"
    Private Const DTXT_WC_ALIBIFLDS_EX = "Example"

    '---------------------------------------------------------------- PRIVATE MEMBERS
    Private mFields As String
    ''' <summary>
    ''' Stays False unless the OK button closes the form, so callers read it to tell OK from Cancel
    ''' or a plain close.
    ''' </summary>
    Private mOk As Boolean

    ''' <summary>
    ''' Flat table in groups of three: field code, sample value for the preview, then the real
    ''' value, which FormatPid overwrites on each call. The real values persist in this shared array
    ''' between calls.
    ''' </summary>
    Private Shared ALLOWED_FIELDS() As String = {"S", "1", "", "G", "5.000", "", "T", "1.000", "", "K", "PT", "", "U", "kg", "", "P", "00000-000050", ""}
    '---------------------------------------------------------------- PUBLIC METHODS
    Public Sub New(ByVal fields As String)
        MyBase.New()
        InitializeComponent()
        ' Kept until OK is pressed; Cancel leaves the value passed in unchanged.
        mFields = fields
    End Sub

    Private Sub FAlibiFields_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadLanguage()
        ' Setting the text also raises TextChanged, which refreshes the preview.
        txtFields.Text = mFields
        ShowExample()
    End Sub

    Private Sub LoadLanguage()
        ' Load language
        Me.Text = FConsole.Dict.GetText("TXT_WC_ALIBIFLDS_HEAD", DTXT_WC_ALIBIFLDS_HEAD)
        lblTitle.Text = FConsole.Dict.GetText("TXT_WC_ALIBIFLDS_TITLE", DTXT_WC_ALIBIFLDS_TITLE)
        lblLegend.Text = FConsole.Dict.GetText("TXT_WC_ALIBIFLDS_LEGEND", DTXT_WC_ALIBIFLDS_LEGEND)
        lblFields.Text = FConsole.Dict.GetText("TXT_WC_ALIBIFLDS", DTXT_WC_ALIBIFLDS)
        lblExample.Text = FConsole.Dict.GetText("TXT_WC_ALIBIFLDS_EX", DTXT_WC_ALIBIFLDS_EX)
    End Sub

    ''' <summary>
    ''' Builds the preview using the sample column. For example, "G-T" gives "5.000-1.000", and
    ''' "GGS" gives "G1".
    ''' </summary>
    Private Sub ShowExample()
        Dim i, j As Integer
        Dim res, allowedFld, fld, prec As String
        res = ""
        allowedFld = ""
        prec = ""
        ' A code's value is held in allowedFld and written out only when the next character
        ' arrives or the loop ends. This lets a second identical code cancel it.
        For i = 0 To txtFields.Text.Length - 1
            ' filter correct fields
            fld = txtFields.Text.Substring(i, 1)
            Dim found As Boolean = False
            For j = 0 To ALLOWED_FIELDS.Length - 1 Step 3
                If ALLOWED_FIELDS(j) = fld Then
                    ' A repeated code stands for itself: the held value is dropped and one literal
                    ' letter is written. For "GGG", the third G starts a new gross field.
                    If prec = fld Then
                        res += fld
                        allowedFld = ""
                        prec = ""
                    Else
                        ' A different code flushes the value still held from the previous code, so
                        ' "GT" gives "5.0001.000".
                        res += allowedFld
                        prec = fld
                        allowedFld = ALLOWED_FIELDS(j + 1)
                    End If
                    found = True
                    Exit For
                End If
            Next
            ' Any character that is not a code is copied as is, after flushing the held value.
            If Not found Then
                res += allowedFld
                res += fld
                prec = ""
                allowedFld = ""
            End If
        Next
        ' Writes the value of a code that is the last character of the pattern.
        If allowedFld <> "" Then
            res += allowedFld
        End If
        txtExample.Text = res
    End Sub

    Public Property Fields() As String
        Get
            Return mFields
        End Get
        Set(ByVal Value As String)
            mFields = Value
        End Set
    End Property

    Public ReadOnly Property Ok() As Boolean
        Get
            Return mOk
        End Get
    End Property

    ''' <summary>
    ''' Only this path copies the edited text back and sets Ok.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        mFields = txtFields.Text
        mOk = True
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub txtFields_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtFields.TextChanged
        ShowExample()
    End Sub

    ''' <summary>
    ''' Same parsing as ShowExample, but it fills the third column with the given values and
    ''' substitutes them instead of the samples.
    ''' </summary>
    Public Shared Function FormatPid(ByVal fields As String, ByVal scale As String, ByVal gross As String, ByVal tare As String, _
                                        ByVal unit As String, ByVal taretype As String, ByVal pid As String) As String
        Dim i, j As Integer
        Dim res, allowedFld, fld, prec As String
        res = ""
        allowedFld = ""
        prec = ""
        ' Slots 2, 5, 8, 11, 14 and 17 are the real-value column for S, G, T, K, U and P.
        ALLOWED_FIELDS(2) = scale
        ALLOWED_FIELDS(5) = gross
        ALLOWED_FIELDS(8) = tare
        ALLOWED_FIELDS(11) = taretype
        ALLOWED_FIELDS(14) = unit
        ALLOWED_FIELDS(17) = pid
        For i = 0 To fields.Length - 1
            ' filter correct fields
            fld = fields.Substring(i, 1)
            Dim found As Boolean = False
            For j = 0 To ALLOWED_FIELDS.Length - 1 Step 3
                If ALLOWED_FIELDS(j) = fld Then
                    If prec = fld Then
                        res += fld
                        allowedFld = ""
                        prec = ""
                    Else
                        res += allowedFld
                        prec = fld
                        ' Offset 2 picks the real value just stored, while ShowExample uses offset
                        ' 1 for the sample.
                        allowedFld = ALLOWED_FIELDS(j + 2)
                    End If
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                res += allowedFld
                res += fld
                prec = ""
                allowedFld = ""
            End If
        Next
        If allowedFld <> "" Then
            res += allowedFld
        End If
        Return res
    End Function

End Class
