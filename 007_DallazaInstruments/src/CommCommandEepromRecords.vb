Imports Dallaza.Communication

''' <summary>
''' Reads how many records the weigh list holds; ERR39 when it holds none.
''' </summary>
Public Class CommCommandEepromRecords
    Inherits CommCommand
    Private mNumRecords As Integer

    Public Sub New(ByVal CommPort As CommPort)
        MyBase.New(CommPort, "EEPROM RECORDS", "EERECS" & ControlChars.CrLf, 2000, CommPriority.Low, "EERECS,(?<n>\d+)\r\n")
    End Sub

    Public ReadOnly Property NumRecords() As Integer
        Get
            Return mNumRecords
        End Get
    End Property

    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        mNumRecords = Integer.Parse(e.Match.Groups("n").Value)
    End Sub
End Class
