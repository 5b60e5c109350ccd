' Holds the UData control's menu items and its selected and parent-selected IBase objects as
' WithEvents fields, so the class can handle their events.
Imports System.Drawing.Printing
Imports System.Data.OleDb

Partial Public Class UData
    Inherits System.Windows.Forms.UserControl

#Region "Events"
#End Region

#Region "Properties"


#Region "Self-control"
    ''' <summary>
    ''' Each menu item is held WithEvents, so any method of the class whose Handles clause names it
    ''' runs on its events; the field is Nothing until assigned, and raises nothing before then.
    ''' </summary>
    Private WithEvents MNUDelete As MenuItem
    Private WithEvents MNUTxSelectedPrintVectors As MenuItem
    Private WithEvents MNURxSelectedPrintVectors As MenuItem
    Private WithEvents MNUEditPrintVector As MenuItem
    Private WithEvents MNUChangeSelectedPrintVectors As MenuItem
    Private WithEvents MNUUpdatePrintVectors As MenuItem
    Private WithEvents MNUEditBasic As MenuItem
    Private WithEvents MNUTxSelectedBasic As MenuItem
    Private WithEvents MNURxSelectedBasic As MenuItem
    Private WithEvents MNUEditDisplayFormat As MenuItem
    Private WithEvents MNUTxSelectedDisplayFormat As MenuItem
    Private WithEvents MNURxSelectedDisplayFormat As MenuItem
    Private WithEvents MNUExportSelectedCustomers As MenuItem
    Private WithEvents MNUCutSelectedRecord As MenuItem
    Private WithEvents MNUCopySelectedRecord As MenuItem
    Private WithEvents MNUPasteSelectedRecord As MenuItem
    Private WithEvents MNUUpSelectedRecord As MenuItem
    Private WithEvents MNUDownSelectedRecord As MenuItem
    Private WithEvents MNUClearSelectedRecords As MenuItem
    Private WithEvents MNUTxSelectedRecords As MenuItem
    Private WithEvents MNUTxSelectedRecordsBroadcast As MenuItem
    Private WithEvents MNURxSelectedRecords As MenuItem
    Private WithEvents MNUTxSelectedTables As MenuItem
    Private WithEvents MNUTxSelectedTablesBroadcast As MenuItem
    Private WithEvents MNURxSelectedTables As MenuItem
#End Region

    ''' <summary>
    ''' Assigning a new object to a WithEvents field moves its handlers from the old object to the
    ''' new one, so a replaced selection no longer raises events in this control.
    ''' </summary>
    Private WithEvents mSelectedObject As IBase
    ''' <summary>
    ''' Kept apart from mSelectedObject, so events from both objects can be handled at the same
    ''' time.
    ''' </summary>
    Private WithEvents mParentSelectedObject As IBase
#End Region


End Class
