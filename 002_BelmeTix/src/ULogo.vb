''' <summary>
''' Editor of the text logo of a scale: a bitmap of 48 x 8 dots, stored row by row, 8 dots to a
''' byte with the leftmost dot in the high bit (48 bytes). A click or a drag with the left button
''' sets dots, with the right button clears them; every change raises Changed.
''' </summary>
Public Class ULogo
    Inherits System.Windows.Forms.UserControl

    Public Event Changed()

    Private m_Columns As Integer
    Private m_Rows As Integer
    Private m_Logo() As Byte
    Private m_Language As String

    Public Sub New()
        Me.New(48, 8)
    End Sub

    Protected Sub New(ByVal columns As Integer, ByVal rows As Integer)
        MyBase.New()
        m_Columns = columns
        m_Rows = rows
        ReDim m_Logo(columns * rows \ 8 - 1)
        Me.DoubleBuffered = True
        Me.BackColor = Color.White
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Size = New Size(columns * 3 + 2, rows * 2 + 2)
    End Sub

    ''' <summary>
    ''' The language of the texts of the editor.
    ''' </summary>
    Public Property Language() As String
        Get
            Return m_Language
        End Get
        Set(ByVal value As String)
            m_Language = value
        End Set
    End Property

    Public Property Logo() As Byte()
        Get
            Return m_Logo
        End Get
        Set(ByVal value As Byte())
            m_Logo = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The low byte of the sum of the logo bytes, stored after them.
    ''' </summary>
    Public ReadOnly Property Checksum() As Byte
        Get
            Dim sum As Integer = 0
            For Each b As Byte In m_Logo
                sum += b
            Next
            Return CByte(sum And &HFF)
        End Get
    End Property

    ''' <summary>
    ''' Shows the logo of a setup value: hex text, two characters per byte; the checksum and
    ''' anything past the logo are left out, and missing bytes are blank.
    ''' </summary>
    Public Sub LoadLogo(ByVal value As String)
        Dim bytes(m_Logo.Length - 1) As Byte
        If value Is Nothing Then value = ""
        For i As Integer = 0 To bytes.Length - 1
            If value.Length >= 2 * i + 2 Then bytes(i) = Convert.ToByte(value.Substring(2 * i, 2), 16)
        Next
        Logo = bytes
    End Sub

    ''' <summary>
    ''' Returns how many tab indexes the editor takes.
    ''' </summary>
    Public Function SetTabIndex(ByVal index As Integer) As Integer
        Me.TabIndex = index
        Return 1
    End Function

    Private ReadOnly Property Cell() As Integer
        Get
            Return Math.Max(1, Math.Min(Me.ClientSize.Width \ m_Columns, Me.ClientSize.Height \ m_Rows))
        End Get
    End Property

    Private Function GetDot(ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim bit As Integer = y * m_Columns + x
        Return (m_Logo(bit \ 8) And (&H80 >> (bit Mod 8))) <> 0
    End Function

    Private Sub SetDot(ByVal x As Integer, ByVal y As Integer, ByVal dot_on As Boolean)
        If x < 0 OrElse y < 0 OrElse x >= m_Columns OrElse y >= m_Rows OrElse GetDot(x, y) = dot_on Then Return
        Dim bit As Integer = y * m_Columns + x
        m_Logo(bit \ 8) = m_Logo(bit \ 8) Xor CByte(&H80 >> (bit Mod 8))
        Me.Invalidate()
        RaiseEvent Changed()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim c As Integer = Cell
        For y As Integer = 0 To m_Rows - 1
            For x As Integer = 0 To m_Columns - 1
                If GetDot(x, y) Then e.Graphics.FillRectangle(Brushes.Black, x * c, y * c, c, c)
            Next
        Next
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Me.Focus()
        OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not Me.Enabled Then Return
        If e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Right Then
            SetDot(e.X \ Cell, e.Y \ Cell, e.Button = MouseButtons.Left)
        End If
    End Sub

End Class

''' <summary>
''' Editor of the graphic logo of a scale: 160 x 32 dots, 640 bytes, laid out as ULogo's.
''' </summary>
Public Class UGLogo
    Inherits ULogo

    Public Sub New()
        MyBase.New(160, 32)
    End Sub

End Class
