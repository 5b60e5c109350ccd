Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Handed to OnValidate with the match of the command's ResponsePattern on the reply.
''' </summary>
Public Class CommCommandValidateEventArgs
    Inherits EventArgs
    Private mMatch As Match

    Public Sub New(ByVal m As Match)
        mMatch = m
    End Sub

    Public ReadOnly Property Match() As Match
        Get
            Return mMatch
        End Get
    End Property
End Class

''' <summary>
''' Progress of a long transfer: the text received so far and the length expected in all (0 when
''' unknown).
''' </summary>
Public Class CommCommandProgressEventArgs
    Inherits EventArgs
    Private mBuffer As StringBuilder
    Private mTotLen As Integer

    Public Sub New(ByVal buffer As StringBuilder, ByVal totLen As Integer)
        mBuffer = buffer
        mTotLen = totLen
    End Sub

    Public ReadOnly Property Buffer() As StringBuilder
        Get
            Return mBuffer
        End Get
    End Property

    Public ReadOnly Property TotLen() As Integer
        Get
            Return mTotLen
        End Get
    End Property
End Class
