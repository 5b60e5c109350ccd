Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Security
Imports System.Security.Permissions

''' <summary>
''' A hidden native window that registers one system-wide hotkey and raises HotKeyMatch only
''' after Ctrl, Shift and Alt have been released.
''' </summary>
Public Class GlobalHotKeyListener
    Inherits NativeWindow
    Implements IDisposable

    Public Const WS_EX_NOACTIVATE = &H8000000
    Public Const WS_MINIMIZE = &H20000000
    Public Const WM_HOTKEY = &H312
    Const VK_SHIFT = &H10
    Const VK_CTRL = &H11
    Const VK_ALT = &H12

    '<summary>
    'Fires when the hotkey gets matched
    '</summary>
    Public Event HotKeyMatch()
    'True if the key is a CTRL key
    Private IsCtrlMod As Boolean
    Private mRegistered As Boolean ' operazione riuscita

    ''' <summary>
    ''' Shared, so while any instance waits for the modifier keys to be released, hotkey
    ''' messages to every instance are ignored.
    ''' </summary>
    Private Shared mWaitingRelease As Boolean

    ' Registers the hot key with the operating system
    Private Declare Function RegisterHotKey Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal Id As Integer, <MarshalAs(UnmanagedType.U4)> ByVal fsModifiers As Integer, <MarshalAs(UnmanagedType.U4)> ByVal vkey As Integer) As Boolean

    ' Unregisters the hot key with the operating system
    Public Declare Function UnregisterHotKey Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal Id As Integer) As Boolean

    Public Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Integer) As Short

    '<summary>
    'Modifiers
    '</summary>
    Public Enum HotKeyModifierFlags
        MOD_ALT = 1
        MOD_CONTROL = 2
        MOD_SHIFT = 4
        MOD_WIN = 8
    End Enum

    Private m_windowHandle As Integer
    Private m_modifiers As Integer
    Private m_key As Integer
    Private m_Id As Integer

    ''' <summary>
    ''' Expose the only property
    ''' </summary>
    Public Property Modifiers() As Integer
        Get
            Return m_modifiers
        End Get
        Set(ByVal Value As Integer)
            m_modifiers = Value
        End Set
    End Property

    Public Sub New(ByVal fsModifiers As Integer, ByVal vkey As Integer)
        ' A vkey of zero registers nothing and creates no window, so Dispose then has nothing
        ' to unregister.
        If vkey Then
            If (fsModifiers And HotKeyModifierFlags.MOD_CONTROL) > 0 Then
                IsCtrlMod = True
            End If
            ' Sets up the modifiers
            m_key = vkey
            m_modifiers = fsModifiers
            ' The id identifies this registration to RegisterHotKey and UnregisterHotKey; it
            ' is drawn from 0 to 4999.
            m_Id = (New Random()).Next(0, 5000)
            Dim cp As New CreateParams
            cp.Caption = ""
            cp.ClassName = "STATIC"
            cp.X = 0
            cp.Y = 0
            cp.Height = 0
            cp.Width = 0
            ' The window handle must exist before RegisterHotKey, because WM_HOTKEY is posted
            ' to this handle.
            Me.CreateHandle(cp)
            ' On failure the constructor throws and mRegistered stays False, so Dispose skips
            ' UnregisterHotKey.
            If Not RegisterHotKey(Me.Handle, m_Id, fsModifiers, vkey) Then
                mRegistered = False
                Throw New ApplicationException("Key already registered by another process!! Please choose another combination!")
            End If
            mRegistered = True
        End If
    End Sub

    ''' <summary>
    ''' Overrides the default WndProc
    ''' </summary>
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        Dim ctrlState, shiftState, altState As Short

        ctrlState = GetKeyState(VK_CTRL)
        shiftState = GetKeyState(VK_SHIFT)
        altState = GetKeyState(VK_ALT)

        Select Case m.Msg
            Case WM_HOTKEY
                ' ignora l'evento se già occupato a rilasciare precedente
                If Not mWaitingRelease Then
                    mWaitingRelease = True
                    ' attendi rilascio tasti di modifica
                    While Not (ctrlState >= 0 AndAlso shiftState >= 0) OrElse altState < 0
                        ctrlState = GetKeyState(VK_CTRL)
                        shiftState = GetKeyState(VK_SHIFT)
                        altState = GetKeyState(VK_ALT)
                        ' DoEvents keeps messages flowing during the wait, so another
                        ' WM_HOTKEY can arrive here; mWaitingRelease makes it a no-op.
                        Application.DoEvents()
                    End While
                    RaiseEvent HotKeyMatch()
                    mWaitingRelease = False
                End If
        End Select
        ' Every message, WM_HOTKEY included, still reaches the base window procedure.
        MyBase.WndProc(m)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mRegistered Then UnregisterHotKey(Me.Handle, m_Id)
        If Me.Handle <> IntPtr.Zero Then
            Try
                Me.DestroyHandle()
            Catch ex As InvalidCastException
                ' Mono destroys only a control's window here; this one stays until the program ends.
            End Try
        End If
        ' rimuove la registrazione dell'hot key globale
    End Sub

End Class
