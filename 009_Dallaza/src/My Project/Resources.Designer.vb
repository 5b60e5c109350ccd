Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The library's own resources (Resources.resx beside this file).
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Dallaza.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Dallaza32() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Dallaza32"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Dallaza16() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Dallaza16"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Dallaza() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Dallaza"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Diniback() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Diniback"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
