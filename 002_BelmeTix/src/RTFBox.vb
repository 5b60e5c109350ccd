' Extends RichTextBox to draw a vertical black guide line at a chosen character column and to
' expose the vertical scroll position. Every window message goes to the base control first and is
' then followed by DrawLine, so the line is painted on top of whatever the base control just drew.
' Horizontal scrolling invalidates the control so the line moves with the text. The line's x
' coordinate combines the horizontal scroll position, read through GetScrollInfo, with the
' measured width of the character "1", so it matches a text column only when every character has
' that width.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Security.Permissions

Public Class RTFBox
    Inherits System.Windows.Forms.RichTextBox


#Region "Variables"
    ''' <summary>
    ''' Column count at which the guide is drawn; 0 or less draws nothing.
    ''' </summary>
    Private mLine As Integer = 0
   Private mLineEnabled As Boolean
#End Region

#Region "Win32"
    ''' <summary>
    ''' Mirrors the Win32 SCROLLINFO layout field for field; cbSize must hold the structure size
    ''' before the call.
    ''' </summary>
    Private Structure SCROLLINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public nMin As Integer
        Public nMax As Integer
        Public nPage As Integer
        Public nPos As Integer
        Public nTrackPos As Integer
    End Structure

    Private Enum ScrollBarDirection
        SB_HORZ = &H0
        SB_VERT = &H1
        SB_CTL = &H2
        SB_BOTH = &H3
    End Enum

    Private Enum ScrollInfoMask
        SIF_RANGE = &H1
        SIF_PAGE = &H2
        SIF_POS = &H4
        SIF_DISABLENOSCROLL = &H8
        SIF_TRACKPOS = &H10
        SIF_ALL = (SIF_RANGE Or SIF_PAGE Or SIF_POS Or SIF_TRACKPOS)
    End Enum

    <DllImport("user32.dll")> _
    Private Shared Function GetScrollInfo(ByVal hWnd As IntPtr, ByVal fnBar As ScrollBarDirection, ByRef lpsi As SCROLLINFO) As Integer
    End Function

    <DllImport("user32.dll")> _
    Public Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As Integer) As Integer
    End Function

    <DllImport("user32.dll")> _
    Private Shared Function SetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As Integer, ByVal nPos As Integer, ByVal bRedraw As Boolean) As Integer
    End Function

    Private Const SB_HORZ As Integer = &H0
    Private Const SB_VERT As Integer = &H1
    Private Const WM_USER As Integer = &H400
    ''' <summary>
    ''' Rich edit messages that read and set the scroll position in pixels as a POINT, unlike the
    ''' scroll bar thumb position used by VPosition.
    ''' </summary>
    Private Const EM_GETSCROLLPOS As Integer = WM_USER + 221
    Private Const EM_SETSCROLLPOS As Integer = WM_USER + 222

   <DllImport("user32.dll")> _
   Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As IntPtr, ByRef lParam As Point) As Int32
   End Function
#End Region

#Region "Overrides"
    ''' <summary>
    ''' Drawing after the base handling puts the guide on top of the freshly painted text; it runs
    ''' for every message, not just paint.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        MyBase.WndProc(m)
        DrawLine()
    End Sub

    Protected Overrides Sub OnHScroll(ByVal e As System.EventArgs)
        MyBase.OnHScroll(e)
        ' Invalidating forces a repaint, after which WndProc redraws the guide at the new scroll
        ' offset.
        If mLineEnabled Then Me.Invalidate()
    End Sub
#End Region

#Region "Ruler"
    Public Property Line() As Integer
        Get
            Return mLine
        End Get
        Set(ByVal value As Integer)
            mLine = value
            ' Invalidate removes the old line; the next message handled by WndProc draws it at the
            ' new column.
            Me.Invalidate()
        End Set
    End Property

    Public Property LineEnabled() As Boolean
        Get
            Return mLineEnabled
        End Get
        Set(ByVal value As Boolean)
            mLineEnabled = value
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns the width of only the first character of str, since the single measured range is (0,
    ''' 1); MeasureTrailingSpaces lets a space count. The Graphics, StringFormat and regions are all
    ''' disposed before returning.
    ''' </summary>
    Public Function GetStringWidth(ByVal str As String) As Single
        Dim iRanges As CharacterRange() = {New CharacterRange(0, 1)}
        Dim stringFormat As New StringFormat
        stringFormat.SetMeasurableCharacterRanges(iRanges)
        stringFormat.FormatFlags = Drawing.StringFormatFlags.MeasureTrailingSpaces
        Dim drawingArea As Graphics = Me.CreateGraphics
        Dim layout As SizeF = drawingArea.MeasureString(str, Me.Font, New PointF(0, 0), stringFormat)

        ' create rectangle passed to MeasureCharacterRanges
        Dim layoutRect As New RectangleF(0, 0, layout.Width, Me.Font.GetHeight(drawingArea))
        ' return Region array
        Dim measureRegion As System.Drawing.Region() = drawingArea.MeasureCharacterRanges(str, Me.Font, layoutRect, stringFormat)
        Dim width As Single = measureRegion(0).GetBounds(drawingArea).Width
        For Each rgn As System.Drawing.Region In measureRegion
            rgn.Dispose()
        Next
        drawingArea.Dispose()
        stringFormat.Dispose()
        Return width
    End Function

    ''' <summary>
    ''' Returns the horizontal scroll position negated, which is the x offset of column 0 in client
    ''' coordinates; the result of GetScrollInfo is not checked, so a failed call leaves nPos at 0.
    ''' </summary>
    Private Function RTFStartPosition() As Integer
        Dim borderM As Int32 = SystemInformation.Border3DSize.Width
        Dim xScr As Integer = SystemInformation.VerticalScrollBarWidth
        Dim si As New SCROLLINFO()
        si.cbSize = Marshal.SizeOf(si)
        ' Only SIF_POS is requested, so nPos is the only field filled in.
        si.fMask = CInt(ScrollInfoMask.SIF_POS)

        ' you can check ret boolean value for error handling
        Dim ret As Integer = GetScrollInfo(Me.Handle, _
        ScrollBarDirection.SB_HORZ, si)
        Return -si.nPos
    End Function

    Private Sub DrawLine()
        If mLineEnabled AndAlso mLine > 0 Then
            Dim newGraph As Graphics = Me.CreateGraphics
            Dim mPos As Single
            mPos = RTFStartPosition() + mLine * GetStringWidth("1")
            If mPos > 0 Then newGraph.DrawLine(Pens.Black, mPos, 0, mPos, Me.Height)
            newGraph.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Reads and moves the vertical scroll bar thumb through the Win32 scroll bar API; the set asks
    ''' for the bar to be redrawn at once.
    ''' </summary>
    Public Property VPosition() As Integer
        Get
            Return GetScrollPos(Me.Handle, ScrollBarDirection.SB_VERT)
        End Get
        Set(ByVal Value As Integer)
            SetScrollPos(Me.Handle, ScrollBarDirection.SB_VERT, Value, True)
        End Set
    End Property


    ''' <summary>
    ''' Pixel scroll position of the content; the Point goes by reference so the control fills it on
    ''' get, and on set X is 0, which also moves the horizontal position to 0.
    ''' </summary>
    Public Property VScrollPosition() As Integer
        Get
            Dim mpoint As New Point(0, 0)
            SendMessage(Me.Handle, EM_GETSCROLLPOS, IntPtr.Zero, mpoint)
            Return mpoint.Y
        End Get
        Set(ByVal Value As Integer)
            Dim mpoint As New Point(0, Value)
            SendMessage(Me.Handle, EM_SETSCROLLPOS, IntPtr.Zero, mpoint)
        End Set
    End Property

#End Region

End Class
