''' <summary>
''' A combo box whose items are translation keys: the keys are kept, and the items show their
''' translation in the language of the form, keeping the selection when the language changes.
''' </summary>
Public Class LocalizedCombo

    Private ReadOnly m_Combo As ComboBox
    Private ReadOnly m_Keys As New List(Of String)

    Public Sub New(ByVal aControl As Control)
        m_Combo = CType(aControl, ComboBox)
        For Each Item As Object In m_Combo.Items
            m_Keys.Add(CStr(Item))
        Next
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Combo.Name
        End Get
    End Property

    Private Function Translated(ByVal Key As String) As String
        Dim theForm As CaToolForm = TryCast(m_Combo.FindForm(), CaToolForm)
        If theForm Is Nothing Then Return Key
        Return theForm.GetTranslatedText(Key)
    End Function

    Public Sub Translate()
        Dim Selected As Integer = m_Combo.SelectedIndex
        For i As Integer = 0 To m_Keys.Count - 1
            m_Combo.Items(i) = Translated(m_Keys(i))
        Next
        If m_Combo.SelectedIndex <> Selected Then m_Combo.SelectedIndex = Selected
    End Sub

    Public Sub Add(ByVal Key As String)
        m_Keys.Add(Key)
        m_Combo.Items.Add(Translated(Key))
    End Sub

    Public Sub RemoveAt(ByVal Index As Integer)
        m_Keys.RemoveAt(Index)
        m_Combo.Items.RemoveAt(Index)
    End Sub

End Class
