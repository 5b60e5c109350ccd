Imports System.Diagnostics
Imports System.Runtime.InteropServices

Public Class RunningPlatform
   <DllImport("kernel32.dll")> _
   Private Shared Function EscapeCommFunction(ByVal hFile As Integer, ByVal ifunc As Long) As Boolean
   End Function

   <DllImport("kernel32.dll", SetLastError:=True)> Private Shared Function IsWow64Process(ByVal hProcess As IntPtr, _
   ByRef wow64Process As Integer) As Integer
   End Function

   Public Shared Function Is64BitProcess() As Boolean
      ' An 8-byte pointer means a 64-bit process.
      If (IntPtr.Size = 8) Then
         Return True
         ' 64 Bit
      Else
         Return False
         ' 32 Bit
      End If
   End Function

   Public Shared Function Is64BitOperatingSystem() As Boolean
      ' Check if this process is natively an x64 process. If it is, it will only run on x64 environments, thus the environment must be x64.
      If Is64BitProcess() Then Return True

      ' Check if this process is an x86 process running on x64 environment.
      Return InternalCheckIsWow64()
   End Function

   Public Shared Function InternalCheckIsWow64() As Boolean
      ' IsWow64Process is only called from version 5.1 on, and earlier versions report False. A
      ' failed call also reports False.
      If (Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version.Minor >= 1) OrElse Environment.OSVersion.Version.Major >= 6 Then

         Using p As Process = Process.GetCurrentProcess()
            Dim retVal As Integer

            If IsWow64Process(p.Handle, retVal) = 0 Then
               Return False
            End If

            Return If(retVal <> 0, True, False)
         End Using
      Else
         Return False
      End If
   End Function
End Class
