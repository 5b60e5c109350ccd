''' <summary>
''' SetupValue pairs a stored value with an optional display text, built either from two strings or
''' from a single string of the form "value;text". Its Text property falls back to the value when no
''' usable text was given. SetupValues is a typed list of these pairs, and each Add overload returns
''' the item it added.
''' </summary>
Public Class SetupValue
    Private m_Value As String
    Private m_Text As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Both assignments go through the property setters, so an empty or blank value throws here.
    ''' </summary>
    Public Sub New(ByVal NewValue As String, ByVal NewText As String)
        Value = NewValue
        Text = NewText
    End Sub

    Public Sub New(ByVal NewValue As String)
        ' Splits at the last semicolon, so "10;Ten" gives Value "10" and Text "Ten", and "a;b;c"
        ' gives "a;b" and "c". A string with no semicolon, or one only at index 0, becomes both
        ' value and text.
        Dim n As Integer = NewValue.LastIndexOf(";")
        If n > 0 Then
            Value = NewValue.Substring(0, n)
            Text = NewValue.Substring(n + 1)
        Else
            Value = NewValue
            Text = NewValue
        End If
    End Sub

    ''' <summary>
    ''' Core value of the Setup
    ''' </summary>
    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            ' Blank input is rejected too: "  " trims to length 0, throws ApplicationException and
            ' leaves m_Value unchanged.
            If Value.Trim.Length > 0 Then
                m_Value = Value
            Else
                Throw New ApplicationException("Impossible to assign empty string to property Value!")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Optional value to be displayed instead of the core value
    ''' </summary>
    Public Property Text() As String
        Get
            ' A Text that was never set, is empty, or is whitespace returns m_Value instead.
            If m_Text IsNot Nothing AndAlso m_Text.Trim.Length > 0 Then
                Return m_Text
            Else
                Return m_Value
            End If
        End Get
        Set(ByVal Value As String)
            m_Text = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Reads the field directly, so unlike the Text property there is no fallback to the value.
        Return m_Text
    End Function

End Class

''' <summary>
''' Values for Setups
''' </summary>
Public Class SetupValues
    Inherits CollectionBase

    Public Overloads Function Add(ByVal Value As String, ByVal Text As String) As SetupValue
        ' Built through the two-argument constructor, so an empty value throws before anything is
        ' added.
        Dim NewValue As New SetupValue(Value, Text)
        Return Add(NewValue)
    End Function

    Public Overloads Function Add(ByVal Value As SetupValue) As SetupValue
        ' Duplicates are not checked; the same instance is returned to the caller.
        Me.InnerList.Add(Value)
        Return Value
    End Function

    Default Public Property Item(ByVal Index As Integer) As SetupValue
        Get
            Return CType(Me.InnerList(Index), SetupValue)
        End Get
        Set(ByVal Value As SetupValue)
            Me.InnerList(Index) = Value
        End Set
    End Property

End Class
