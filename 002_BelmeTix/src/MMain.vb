Imports Dallaza

Module MMain
    ''' <summary>
    ''' Set to the main form just before Application.Run, so other code can reach the form while the
    ''' message loop runs; it stays Nothing until then.
    ''' </summary>
    Public nFMain As FMain
    Public Enum ModeFunction
        Standard
        Supervisor
        Factory
    End Enum
    Private m_CommunicationLog As CommTraceListener
    Private m_Mode As ModeFunction
    Private m_ShowLog As Boolean
    Private m_CommunicationFlag As Boolean
    Public Property CommunicationFlag As Boolean
        Get
            Return m_CommunicationFlag
        End Get
        Set(value As Boolean)
            m_CommunicationFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Reset to Standard each time RunApp starts, and raised to Supervisor only by the command-line
    ''' check there.
    ''' </summary>
    Public Property Mode As ModeFunction
        Get
            Return m_Mode
        End Get
        Set(ByVal value As ModeFunction)
            m_Mode = value
        End Set
    End Property
    Public Property ShowLog As Boolean
        Get
            Return m_ShowLog
        End Get
        Set(value As Boolean)
            m_ShowLog = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the listener on first read, so callers never get Nothing; after OnFinalize, the next
    ''' read builds a fresh listener.
    ''' </summary>
    Public ReadOnly Property CommunicationLog As CommTraceListener
        Get
            If m_CommunicationLog Is Nothing Then
                m_CommunicationLog = New CommTraceListener
            End If
            Return m_CommunicationLog
        End Get
    End Property
    ''' <summary>
    ''' Disposes the shared listener and clears the field, so a later CommunicationLog read does not
    ''' hand back a disposed object.
    ''' </summary>
    Public Sub OnFinalize()
        If Not m_CommunicationLog Is Nothing Then
            m_CommunicationLog.Dispose()
            m_CommunicationLog = Nothing
        End If
    End Sub
    Private Const DTXT_EXE_AS_ADMIN = "The application should run with administrator privileges." & vbNewLine &
                                "Right click on the application icon and click on 'Run as administrator'." & vbNewLine &
                                "To permanently run the application as administrator right click on the application icon, click on Properties," & vbNewLine &
                                "select the Shortcut tab, click on Advanced and check 'Run as administrator'." & vbNewLine &
                                "Click Ok, close the Properties page and start the application again." & vbNewLine &
                                "Continue to run the application with lower than administrator privileges?"

    ''' <summary>
    ''' Applies pending file updates before any UI starts: every file named X.rename.txt replaces X,
    ''' first in the startup folder and then in all its subfolders. Returns the process exit code,
    ''' which is 1 when the user declines to continue after a failed replacement.
    ''' </summary>
    <STAThread()>
    Public Function Main(ByVal CmdArgs() As String) As Integer
        ' Attached before anything else, so UI-thread exceptions raised inside Application.Run
        ' reach the logging handler below.
        AddHandler Application.ThreadException, AddressOf Application_ThreadException
        Dim renamed As Boolean = False
        Dim except As Boolean = False
        For Each file In IO.Directory.GetFiles(Application.StartupPath)
            If file.ToLower(System.Globalization.CultureInfo.InvariantCulture).EndsWith(".rename.txt") Then
                ' Strips the 11-character suffix, so core.dll.rename.txt gives core.dll.
                Dim fname As String = file.Substring(0, file.Length - Len(".rename.txt"))
                If IO.File.Exists(fname) Then
                    Try
                        ' The old file is deleted first because File.Move throws when the
                        ' destination exists; a locked file sets except here, and the Move below
                        ' then fails as well.
                        IO.File.Delete(fname)
                    Catch ex As Exception
                        except = True
                    End Try
                End If
                Try
                    IO.File.Move(file, fname)
                Catch ex As Exception
                    except = True
                End Try
                renamed = True
            End If
        Next
        Dim renamedArm As Boolean = False
        Dim exceptArm As Boolean = False
        For Each folder In IO.Directory.GetDirectories(Application.StartupPath)
            RenameFiles(folder, renamedArm, exceptArm)
        Next
        ' A failed delete or move, either at the top level or in any subfolder, asks the user
        ' whether to continue. The wording depends on whether missing administrator rights could
        ' explain the failure.
        If except OrElse exceptArm Then
            If Not IsUserAdministrator() Then
                If MsgBox(DTXT_EXE_AS_ADMIN, MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation) = MsgBoxResult.No Then Return 1
            ElseIf MsgBox("Some updated files could not be replaced. Close all instances of the application and start it again." & vbNewLine &
                          "Continue to run the application with the previous files?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation) = MsgBoxResult.No Then
                Return 1
            End If
        End If
        Return RunApp(CmdArgs)
    End Function
    ''' <summary>
    ''' Does the same rename step as Main for one folder, then recurses into each subfolder; both
    ''' flags are ByRef and only ever set to True, so one failure anywhere stays reported.
    ''' </summary>
    Private Sub RenameFiles(folder As String, ByRef renamed As Boolean, ByRef except As Boolean)
        For Each file In IO.Directory.GetFiles(folder)
            If file.ToLower(System.Globalization.CultureInfo.InvariantCulture).EndsWith(".rename.txt") Then
                Dim fname As String = file.Substring(0, file.Length - Len(".rename.txt"))
                If IO.File.Exists(fname) Then
                    Try
                        IO.File.Delete(fname)
                    Catch ex As Exception
                        except = True
                    End Try
                End If
                Try
                    IO.File.Move(file, fname)
                Catch ex As Exception
                    except = True
                End Try
                renamed = True
            End If
        Next
        For Each folder2 In IO.Directory.GetDirectories(folder)
            RenameFiles(folder2, renamed, except)
        Next
    End Sub
    ''' <summary>
    ''' Loads product data before building the form because the icons come from Product, sets the
    ''' mode from the arguments, then blocks in Application.Run until the main form closes. Returns
    ''' 1 when an exception escapes to this catch or when a requested setup send did not succeed,
    ''' otherwise 0.
    ''' </summary>
    Private Function RunApp(CmdArgs() As String) As Integer
        Try
            Mode = ModeFunction.Standard
            Product.LoadProduct()
            Dim FMain As New FMain
            If Not Product.ProductIcon Is Nothing Then
                FMain.Icon = Product.ProductIcon
            End If
            If Not Product.DriverIcon Is Nothing Then
                FMain.SetDriverIcon(Product.DriverIcon)
            End If

            FMain.ApplicationArguments = CmdArgs
            ' Supervisor mode needs the first three arguments to match these tokens exactly, in
            ' this order and case; later arguments do not affect this check.
            If CmdArgs.Length >= 3 Then
                If String.Compare(CmdArgs(0), "DALLAZA") = 0 Then
                    If String.Compare(CmdArgs(1), "LANVIDEX") = 0 Then
                        If String.Compare(CmdArgs(2), "SUPERVISOR") = 0 Then
                            Mode = ModeFunction.Supervisor
                        End If
                    End If
                End If
            End If
            If CmdArgs.Length > 0 Then
                ' An argument equal to LOG anywhere in the list turns on ShowLog, and the search
                ' stops at the first match.
                For Each ss In CmdArgs
                    If ss = "LOG" Then
                        m_ShowLog = True
                        Exit For
                    End If
                Next
            End If
            nFMain = FMain
            Application.Run(FMain)
            ' The form's send-setup outcome becomes the exit code, so a caller can detect a failed
            ' send.
            If FMain.SendSetup Then
                If Not FMain.SetupSendSuccess Then
                    Return 1
                End If
            End If
        Catch ex As Exception
            Return 1
        End Try
        Return 0
    End Function
    Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ' Writes the exception message and stack trace to the configuration log when a
        ' configuration can be loaded. If deserialization returns Nothing, logging is skipped but
        ' the error form is still opened.
        Dim nFError As New FError
        Dim Configuration As Configuration = Configuration.DeSerializeConfiguration()
        If Not Configuration Is Nothing Then
            Configuration.InsertLog("********** APPLICATION EXCEPTION **********" & vbNewLine, False)
            Configuration.InsertLog(e.Exception.Message & vbNewLine, False)
            Configuration.InsertLog(e.Exception.StackTrace & vbNewLine, False)
            Configuration.InsertLog("*******************************************" & vbNewLine, False)
        End If
        nFError.Apri(e)
    End Sub
    ''' <summary>
    ''' Any failure while querying the Windows identity counts as not administrator, which leads
    ''' Main to show the run-as-administrator prompt.
    ''' </summary>
    Private Function IsUserAdministrator() As Boolean
        Try
            Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent
            Dim principal As New System.Security.Principal.WindowsPrincipal(identity)
            Return principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
