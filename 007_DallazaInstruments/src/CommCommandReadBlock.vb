Imports Dallaza.Communication

''' <summary>
''' Reads one row of a print format: "RBLK,vector,index" answered "RBLK,vector,index,VVVV" (hex),
''' which goes into Block.Value.
''' </summary>
Public Class CommCommandReadBlock
    Inherits CommCommand
    Private mBlock As IPrintRow

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "READ BLOCK", "", 500, CommPriority.Low, "")
    End Sub

    Public Property Block() As IPrintRow
        Get
            Return mBlock
        End Get
        Set(ByVal value As IPrintRow)
            mBlock = value
        End Set
    End Property

    Public Overrides Sub Start()
        ' Block must be set before Start, since the key comes from it. The index is padded to four
        ' digits, so vector 3 and index 12 give "RBLK,3,0012".
        Dim key As String = "RBLK," & mBlock.VectorNumber.ToString & "," & Format(mBlock.Index, "0000")
        mValue = key & ControlChars.CrLf
        ' Because the same key starts the pattern, only an answer for this vector and index
        ' matches.
        ResponsePattern = key & ",(?<value>[0-9A-Fa-f]{4})\r\n"
        MyBase.Start()
    End Sub

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        ' Four hex digits in base 16 give 0 to 65535, so "FFFF" becomes 65535. The result is
        ' written into the caller's IPrintRow object itself.
        mBlock.Value = Convert.ToInt32(e.Match.Groups("value").Value, 16)
    End Sub
End Class
