' Carries a numeric printer error code with a free-form message, and turns the code into text
' through FMain.Dictionary, handing over an English constant with each lookup key.
Imports Dallaza.Dictionary

Public Class PrintVectorException

    ''' <summary>
    ''' English texts passed alongside the dictionary keys in Description; each one stays paired
    ''' with its key.
    ''' </summary>
    Private Const DTXT_PRN_EXC_TIMEOUT As String = "Communication timeout"
    Private Const DTXT_PRN_EXC_1 As String = "Transmissione error"
    Private Const DTXT_PRN_EXC_2 As String = "The format {0} doesn't exist"
    Private Const DTXT_PRN_EXC_3 As String = "Operation not allowed"

    ''' <summary>
    ''' Error code: -1 is a timeout, 0 means no error, 1 to 3 are specific failures, and any other
    ''' value gives a fixed unlocalized text.
    ''' </summary>
    Private m_Number As Integer
    Private m_Message As String

    ''' <summary>
    ''' The default instance means no error, with code 0 and an empty message, so Description is
    ''' empty too.
    ''' </summary>
    Public Sub New()
        Me.New(0, "")
    End Sub

    Public Sub New(ByVal Number As Integer, ByVal Message As String)
        m_Number = Number
        m_Message = Message
    End Sub

    Public ReadOnly Property Number() As Integer
        Get
            Return m_Number
        End Get
    End Property

    ''' <summary>
    ''' Derived only from Number, independently of Message; for example, New(3, "x").Description
    ''' looks up TXT_PRN_EXC_3, while Message stays "x".
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Dim Result As String
            With FMain.Dictionary
                Select Case m_Number
                    Case -1
                        Result = .GetText("TXT_PRN_EXC_TIMEOUT", DTXT_PRN_EXC_TIMEOUT)
                    Case 0
                        Result = ""
                    Case 1
                        Result = .GetText("TXT_PRN_EXC_1", DTXT_PRN_EXC_1)
                    Case 2
                        Result = .GetText("TXT_PRN_EXC_2", DTXT_PRN_EXC_2)
                    Case 3
                        Result = .GetText("TXT_PRN_EXC_3", DTXT_PRN_EXC_3)
                    Case Else
                        Result = "Unknown error"
                End Select
            End With
            Return Result
        End Get
    End Property

    ''' <summary>
    ''' Returns the text given to the constructor unchanged, unlike the dictionary-based
    ''' Description.
    ''' </summary>
    Public ReadOnly Property Message() As String
        Get
            Return m_Message
        End Get
    End Property

End Class
