' Sets up a Windows Forms user control. The constructor runs only the designer's
' InitializeComponent, and Initialize separately rebuilds the shared gCustomers from the singleton
' DataManager, which GetCustomers then returns. Assigning Dictionary stores the localization
' dictionary and reloads the language right away, and Dispose releases the designer components
' before the base class cleans up.
#Region "Includes"

Imports Dallaza

Imports System.Runtime.InteropServices

Imports Dallaza.Dictionary
Imports Dallaza.AnalogData
Imports Dallaza.Graphics

#End Region

Partial Public Class UData
    Inherits System.Windows.Forms.UserControl

#Region "Constants ..."
    Private COLOR_TEXT As Color = Color.Black
    Private COLOR_CAR_LT_32 As Color = Color.Red
    Private COLOR_MACRO As Color = Color.LimeGreen
    Private COLOR_MACRO_PARAM As Color = Color.Blue
    Private COLOR_MACRO_UNKNOWN As Color = Color.Brown
    Private COLOR_MACRO_WRONG As Color = Color.Salmon

    Private RTFBACKCOLOR_ENABLED As Color = System.Drawing.Color.White
    Private RTFBACKCOLOR_DISABLED As Color = System.Drawing.Color.FromArgb(235, 235, 235)
#End Region

#Region "Private Fields"

    Private Property mWebBrowser As New WebBrowser

    Private mWasExpanded As Boolean = False

    Private mPictureZoomPreview As Double = 1
    Private mLastPlot As String = ""
    Private mFireChanged As Boolean = True
    Private mRightMarginLine As Integer = 30
    Private mProgress As CProgress = New CProgress
    Private mSelectionUpdating As Boolean = False

    Private mHtmlSearchIndex As Integer = 0
    Private mJumpToFoundElement As Boolean = False

    Private mBasicSearchIndex As Integer = 0
    Private mTokensSearchIndex As Integer = 0
    Private mDisableSplitterSave As Boolean = True

#End Region

#Region "Components ..."

    'Required by the Windows Form Designer

#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Public Sub Initialize()
        Dim dm As DataManager = DataManager.getSingletonDataManager

        gCustomers = Nothing
        ' Each call builds a new Customers from the singleton DataManager and replaces the shared
        ' instance, so callers of GetCustomers see the latest one.
        gCustomers = New Customers(dm)
    End Sub

    ''' <summary>Dictionary for Localization</summary>
    <CLSCompliant(False)> _
    Public WriteOnly Property Dictionary() As Dictionary
        Set(ByVal value As Dictionary)
            ' The dictionary is stored first, so it is already in place when LoadLanguage runs;
            ' every assignment reloads the language.
            mDictionary = value
            LoadLanguage()
        End Set
    End Property

    Public ReadOnly Property GetCustomers() As Customers
        Get
            Return gCustomers
        End Get
    End Property

#End Region

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components may be Nothing, so it is checked first; the base Dispose runs in every case.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
