' Declares a timer field for the UData user control; WithEvents lets its events be handled with
' Handles clauses.
Imports Dallaza.Dictionary
Imports ScaleCom.ScaleComLink
Imports Dallaza.Instruments
Imports Ionic.Zip
Imports Dallaza
Imports ScintillaNET


Partial Public Class UData
    Inherits System.Windows.Forms.UserControl

#Region " Declarations "

    ''' <summary>
    ''' Unless SynchronizingObject is set, Elapsed runs on a thread-pool thread, not the control's
    ''' UI thread.
    ''' </summary>
    Private WithEvents mPreviewTimer As System.Timers.Timer

#End Region

End Class
