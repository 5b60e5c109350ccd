Imports Dallaza.Communication

''' <summary>
''' Writes one row of a print format: "WBLK,vector,index,start,VVVV" with the index of the
''' parameter block's start and the value in hex. Answer: OK.
''' </summary>
Public Class CommCommandWriteBlock
    Inherits CommCommand
    Private mBlock As IPrintRow
    Private mParamsStart As Integer

    Public Sub New(ByVal CommPort As CommPort, ByVal PrintBlockParamsStart As Integer)
        MyBase.New(CommPort, "WRITE BLOCK", "", 500, CommPriority.Low, "OK\r\n")
        mParamsStart = PrintBlockParamsStart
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
        mValue = "WBLK," & mBlock.VectorNumber.ToString & "," & Format(mBlock.Index, "0000") & "," & Format(mParamsStart, "0000") & "," & Hex(mBlock.Value And &HFFFF).PadLeft(4, "0"c) & ControlChars.CrLf
        MyBase.Start()
    End Sub
End Class
