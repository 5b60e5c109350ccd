''' <summary>
''' Keeps a named button's original position and size alongside a current, scaled copy. Resize
''' always recomputes the current values from the originals times the given ratios, so repeated
''' resizes do not compound rounding. For example, start (100,40) with size 80x30 and ratios 1.5 and
''' 0.5 gives location (150,20) and size 120x15. Changing StartLocation or StartButtonSize does not
''' move the current values until the next Resize. The constructor subscribes the supplied handler,
''' and RaiseClick fires it without any hit test of its own.
''' </summary>
Public Class ScaleButton
    Public Delegate Sub ClickEventHandler()
    Public Event Click As ClickEventHandler

    Private mName As String
    Private mStartLocation As Point
    Private mStartSize As Size
    Private mLocation As Point
    Private mSize As Size

    Public Sub New(name As String, loc As Point, size As Size, man As ClickEventHandler)
        mName = name
        mStartLocation = loc
        mStartSize = size
        mLocation = mStartLocation
        mSize = mStartSize
        AddHandler Click, man
    End Sub

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            mName = value
        End Set
    End Property

    Public Property StartLocation As Point
        Get
            Return mStartLocation
        End Get
        Set(value As Point)
            mStartLocation = value
        End Set
    End Property

    Public Property Location As Point
        Get
            Return mLocation

        End Get
        Set(value As Point)
            mLocation = value
        End Set
    End Property

    Public Property StartButtonSize As Size
        Get
            Return mStartSize
        End Get
        Set(value As Size)
            mStartSize = value
        End Set
    End Property

    Public Property ButtonSize As Size
        Get
            Return mSize
        End Get
        Set(value As Size)
            mSize = value
        End Set
    End Property

    Public Sub Resize(width_ratio As Double, height_ratio As Double)
        mLocation = New Point(CInt(mStartLocation.X * width_ratio), CInt(mStartLocation.Y * height_ratio))
        mSize = New Size(CInt(mStartSize.Width * width_ratio), CInt(mStartSize.Height * height_ratio))
    End Sub

    Public Sub RaiseClick()
        RaiseEvent Click()
    End Sub

End Class
