' Declares callback signatures for handling received data and arrow movement.
Option Explicit On
Option Strict On

Public Delegate Function RxDataDelegate(ByVal RxStrings() As String) As String

Public Delegate Sub OnArrowMovedDelegate(ByVal IsMovingForward As Boolean)
