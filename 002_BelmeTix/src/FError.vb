' A modal dialog for an unhandled thread exception: Apri fills the caption and message fields from
' the exception and then shows the form. The Load handler copies those fields into the controls
' and enables Continue and Report only when building the text succeeded. If the dialog closes with
' Abort, the application exits. Report writes LastException.xml with the displayed text and zips
' it with the configured database and the startup folder's XML settings files.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml

Imports dnzip102interop

Public Class FError

    Inherits System.Windows.Forms.Form

        Private mMessage, mCaption As String
        ''' <summary>
        ''' Starts True and is cleared only by the catch in Apri, which Load reads to decide the
        ''' button states.
        ''' </summary>
        Private bCanContinue As Boolean = True

        Public Sub New()
          MyBase.New()

          'This call is required by the Windows Form Designer.
          InitializeComponent()

          'Add any initialization after the InitializeComponent() call
        End Sub

        Public Sub Apri(ByVal e As Threading.ThreadExceptionEventArgs)
        Try
            ' Layout is vbCr, message, vbCr, vbCr, stack trace, so the message sits below a blank
            ' line and the trace one blank line further down.
            mMessage = String.Format("{0}{1}{0}{0}{2}", "" & vbCr & "", e.Exception.Message, e.Exception.StackTrace)
            mCaption = String.Format("An error of type '{0}' has occured in {1}:", e.Exception.GetType().ToString(), Dallaza.Product.ProductName)

        Catch
            ' Any failure while reading the exception or product name falls back to a fatal text
            ' and disables Continue and Report.
            bCanContinue = False
            mMessage = "The application will be terminated."
            mCaption = "Fatal error"
        End Try

            ' ShowDialog raises Load, so the fields must be set before this call.
            If Me.ShowDialog() = System.Windows.Forms.DialogResult.Abort Then
                System.Windows.Forms.Application.Exit()
            End If

        End Sub

        Private Sub FError_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

            If bCanContinue Then
                btnContinue.Enabled = True
                btnReport.Enabled = True
            Else
                btnContinue.Enabled = False
                btnReport.Enabled = False
            End If

            lblCaption.Text = mCaption
            txtMessage.Text = mMessage

        End Sub

        Private Sub btnReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReport.Click

        Try

            Dim finfo As FileInfo = New FileInfo(System.Windows.Forms.Application.StartupPath & "\LastException.xml")
            Try
                ' Errors are swallowed here; the StreamWriter below overwrites the file in any
                ' case.
                finfo.Delete()
            Catch
            End Try

            Dim fout As StreamWriter = New StreamWriter(System.Windows.Forms.Application.StartupPath & "\LastException.xml")
            Dim outxml As XmlTextWriter = New XmlTextWriter(fout)

            outxml.WriteStartElement("root")

            outxml.WriteElementString("version", System.Windows.Forms.Application.ProductVersion.ToString())
            outxml.WriteElementString("date", Date.Now.ToString())
            outxml.WriteElementString("path", System.Windows.Forms.Application.StartupPath.ToString())
            ' Takes the control texts set in Load, so the report records exactly what the user
            ' saw.
            outxml.WriteElementString("exception", lblCaption.Text)
            outxml.WriteElementString("stacktrace", txtMessage.Text)

            outxml.WriteEndElement() 'chiude 'root'
            outxml.Close()

            'Prima di mandare lo zippo con eventuale database
            Dim DallazaConfig As Configuration

            DallazaConfig = Configuration.DeSerializeConfiguration()

            Dim objZip1 As New dnzip102interop.CGZipFiles
            ' The timestamp gives each report its own name in the startup folder, in the form
            ' Error plus yyyyMMddhhmmss.
            objZip1.ZipFileName = System.Windows.Forms.Application.StartupPath & "\Error" & Date.Now.ToString("yyyyMMddhhmmss") & ".zip"

            'Aggiungo al file zip il database e le configurazioni
            objZip1.AddFile(DallazaConfig.DatabasePath)  'database
            objZip1.AddFile(System.Windows.Forms.Application.StartupPath & "\Configuration.xml") 'configuration
            objZip1.AddFile(System.Windows.Forms.Application.StartupPath & "\Port.xml") 'portsettigns
            objZip1.AddFile(System.Windows.Forms.Application.StartupPath & "\LastException.xml") 'lastexception

            objZip1.IgnorePath = True
            objZip1.MakeZipFile()

            System.Windows.Forms.MessageBox.Show("Report is ready to send at " & Chr(13) & "'" & objZip1.ZipFileName & "'.", "Report Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)

        Catch ex As System.Exception

            ' One handler covers the XML, the configuration load and zipping, so the user is not
            ' told which step failed.
            System.Windows.Forms.MessageBox.Show("An error occured preparing report.", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)

        End Try

    End Sub

End Class
