' Selects a memory area on the scale: the command sends "AREA,<tx>" with CR LF and waits up to 500
' ms for "AREA,<rx>," followed by four six-digit hex addresses. OnValidate turns these into the
' read and write ranges shown by the four read-only properties. The two subclasses fix the area
' codes 1 and 2, answered as 01 and 02.
Imports Dallaza.Communication
Imports System.Text.RegularExpressions
''' <summary>
''' Classe per impostare l'area di comunicazione con la bilancia
''' </summary>
''' <remarks></remarks>
Public Class CommCommandSetArea : Inherits CommCommand
    Private lFromReadAdd As Integer 'recupera tutti i dati impostati in relazione alla memoria
    Private lToReadAdd As Integer  'recupera tutti i dati impostati in relazione alla memoria 
    Private lFromWriteAdd As Integer
    Private lToWriteAdd As Integer
    Private m_IsOiml As Boolean

    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort, ByVal sAreaTx As String, ByVal sAreaRx As String)
        ' In each field the outer unnamed group holds the six digits and the named group inside it
        ' is empty; .NET numbers unnamed groups first, so groups 1 to 4 are the four addresses in
        ' order.
        MyBase.New(CommPort, "", "AREA," & sAreaTx & vbCrLf, 500, Dallaza.Communication.CommCommand.CommPriority.Low, "AREA," & sAreaRx & ",((?<fromreadadd>)[0-9a-fA-F]{6}),((?<toreadadd>)[0-9a-fA-F]{6}),((?<fromwriteadd>)[0-9a-fA-F]{6}),((?<towriteadd>)[0-9a-fA-F]{6})")
    End Sub
    Protected Overrides Sub OnValidate(ByVal e As CommCommandValidateEventArgs)
        ' The "&H" string is converted to Integer as a hex literal: "020000" becomes 131072.
        lFromReadAdd = "&H" & e.Match.Groups(1).Value
        lToReadAdd = "&H" & e.Match.Groups(2).Value
        lFromWriteAdd = "&H" & e.Match.Groups(3).Value
        lToWriteAdd = "&H" & e.Match.Groups(4).Value
    End Sub
    Public ReadOnly Property FromReadAdd() As Integer
        Get
            Return lFromReadAdd
        End Get
    End Property

    Public ReadOnly Property ToReadAdd() As Integer
        Get
            Return lToReadAdd
        End Get
    End Property

    Public ReadOnly Property FromWriteAdd() As Integer
        Get
            Return lFromWriteAdd
        End Get
    End Property

    Public ReadOnly Property ToWriteAdd() As Integer
        Get
            Return lToWriteAdd
        End Get
    End Property



End Class

Public Class CommCommandSetSetupFlashArea : Inherits CommCommandSetArea

    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        MyBase.New(CommPort, "1", "01") ' "AREA,01,01000,20000,01050,20050"
    End Sub

End Class

Public Class CommCommandSetSetupRamArea : Inherits CommCommandSetArea

    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort)
        MyBase.New(CommPort, "2", "02") '"AREA,02,300000,310000,000000,00000"   '"AREA,02,20000,20050,00000,00000"
    End Sub

End Class
