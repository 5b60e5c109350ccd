''' <summary>
''' Pairs a display text with a separate underlying value, both fixed at construction and defaulting
''' to "0". ToString returns Value, so a control listing it shows Value while RealValue travels
''' along.
''' </summary>
Public Class ComboValue
    Private MValue As String
    Private MRealValue As String

    Public Sub New()
        Me.MValue = "0"
        Me.MRealValue = "0"
    End Sub
    Public Sub New(ByVal mfValue As String, ByVal mfRealValue As String)
        Me.MValue = mfValue
        Me.MRealValue = mfRealValue
    End Sub

    Public ReadOnly Property Value() As String
        Get
            Return MValue
        End Get
    End Property

    Public ReadOnly Property RealValue() As String
        Get
            Return MRealValue
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return MValue
    End Function

End Class
