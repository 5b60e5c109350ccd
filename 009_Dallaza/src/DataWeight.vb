Imports System.Globalization

''' <summary>
''' A weight read from an instrument: the value with its unit, decimals, scale number, stability
''' and whether a tare was preset. ToString gives the value with NumDec decimals, a space and the
''' unit as the instrument sent it ("12.50 kg"); ToString(False) gives the value alone.
''' </summary>
Public Class DataWeight

    Private mValue As Decimal
    Private mUM As String = ""

    Public Property NumDec As Integer
    Public Property NumScale As Integer
    Public Property Preset As Boolean
    Public Property Stable As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal value As Decimal, ByVal unit As String)
        mValue = value
        mUM = unit
    End Sub

    Public ReadOnly Property UM As String
        Get
            Return mUM
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ToString(True)
    End Function

    Public Overloads Function ToString(ByVal withUnit As Boolean) As String
        ' The instrument writes a dot for the decimals, so the text does not follow the machine's
        ' culture.
        Dim text As String = mValue.ToString("F" & NumDec.ToString(), CultureInfo.InvariantCulture)
        If withUnit Then
            text &= " " & mUM
        End If
        Return text
    End Function

End Class
