Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The program's own resources (Resources.resx beside this file).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WeighConsole.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property IconaDallaza32() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("IconaDallaza32"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property up_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("up_16x16"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
