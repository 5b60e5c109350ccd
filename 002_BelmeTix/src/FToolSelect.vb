' A modal dialog that lets the user pick one of two calibration tools. On load it fills its labels
' with dictionary texts and with the names of the models flagged Weight06. SelectCalibTool shows
' the dialog over a parent form. It then returns the choice that OnAccepted recorded when the
' dialog closed.
Imports Dallaza.FormSimpleDialog

Public Class FToolSelect

    Private mDictionary As Dallaza.Dictionary.Dictionary

    Private mSelected As WHICH_CALIB_TOOL

    ''' <summary>
    ''' CALIB_TOOL_CANCEL is returned whenever the dialog closes through anything other than OK.
    ''' </summary>
    Public Enum WHICH_CALIB_TOOL
        CALIB_TOOL_CANCEL
        CALIB_TOOL
        CALIB_TOOL2
    End Enum

    ''' <summary>
    ''' These English texts are passed to GetText as defaults alongside their dictionary keys.
    ''' </summary>
    Private Const DTXT_SELECT_CALIBTOOLS As String = "Select the Calibration Tool to use"
    Private Const DTXT_FOR_OTHERS As String = "For all the instruments except"
    Private Const DTXT_FOR_INSTRUMENTS As String = "To use with"

    Public Sub New(ByVal lang As String)
        MyBase.New(lang, False)
        Me.InitializeComponent()

    End Sub

    Private Sub FToolSelect_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        Dim myDic As Dallaza.Dictionary.Dictionary = FMain.Dictionary

        Dim modelText As String = ""

        Me.lblTitle.Text = myDic.GetText("TXT_SELECT_CALIBTOOLS", DTXT_SELECT_CALIBTOOLS)

        Dim mm As New ScaleModels(True, False)

        ' Each flagged model is appended with a trailing separator, which is trimmed afterwards:
        ' models A and B give "A, B, " and then "A, B"; with none flagged the list stays empty.
        For Each m As ScaleModels.SModel In mm.Models

            If m.Weight06 = True Then
                modelText &= m.Name & ", "
            End If
        Next

        If modelText <> "" AndAlso modelText.EndsWith(", ") Then
            modelText = modelText.Substring(0, modelText.Length - 2)
        End If

        ' Both labels show the same model list, each after its own localized prefix.
        Me.lblCalib.Text = myDic.GetText("TXT_FOR_OTHERS", DTXT_FOR_OTHERS) & ": " & modelText
        Me.lblCalib2.Text = myDic.GetText("TXT_FOR_INSTRUMENTS", DTXT_FOR_INSTRUMENTS) & ": " & modelText
    End Sub

    Public Function SelectCalibTool(ByVal father As Form) As WHICH_CALIB_TOOL
        Me.ShowDialog(father)

        Return mSelected
    End Function

    Protected Overrides Sub OnAccepted(ByVal sender As Object, ByVal e As SimpleDialogEventArgs)

        If sender Is Me.cmdOk Then
            ' After OK, the first radio button gives CALIB_TOOL and any other state gives
            ' CALIB_TOOL2.
            If Me.radCalib.Checked = True Then
                mSelected = WHICH_CALIB_TOOL.CALIB_TOOL
            Else
                mSelected = WHICH_CALIB_TOOL.CALIB_TOOL2
            End If
        Else
            mSelected = WHICH_CALIB_TOOL.CALIB_TOOL_CANCEL
        End If

    End Sub

End Class
