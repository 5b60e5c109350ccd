' Print vector shown as a display format, with its own list and tree icon (image 17) and a clone
' that yields a DisplayFormat rather than a plain PrintVector.
Imports System
Imports System.Windows.Forms

Public Class DisplayFormat
    Inherits PrintVector

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies a PrintVector field by field, keeping its ID, but starts with empty Intervals and Raw
    ''' off, and does not take the notes.
    ''' </summary>
    Public Sub New(ByVal pv As PrintVector)
        m_ID = pv.ID
        m_Intervals = ""
        m_Name = pv.Name
        m_Number = pv.Number
        m_Scale = pv.Scale
        mData = pv.Data
        mDataSize = pv.DataSize
        mPrinter = pv.Printer
        mPrinterObj = pv.PrinterObj
        mRaw = False
        mTerm = pv.Term
        mOptions = pv.Options
    End Sub

    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As System.Windows.Forms.ListViewItem
        Get
            Dim mx As New ListViewItem
            mx.Text = m_Name
            mx.SubItems.Add(m_Notes)
            mx.ImageIndex = 17
            mx.Tag = Me
            Return mx
        End Get
    End Property

    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim mn As New TreeNode(m_Name)
            mn.Tag = Me
            mn.ImageIndex = 17
            mn.SelectedImageIndex = 17
            Return mn
        End Get
    End Property

    ''' <summary>
    ''' Copies every setting, ID included, into a new DisplayFormat; unlike the PrintVector
    ''' constructor it keeps Notes, Intervals and Raw.
    ''' </summary>
    Public Overrides Function Clone() As PrintVector
        Dim dspf As New DisplayFormat
        dspf.Name = Me.Name
        dspf.Notes = Me.Notes
        dspf.Number = Me.Number
        dspf.Scale = Me.Scale
        dspf.ID = Me.ID
        dspf.Printer = Me.Printer
        Dim tmp As Object = dspf.PrintRows
        dspf.Numbers = Me.Numbers
        dspf.Intervals = Me.Intervals
        dspf.Term = mTerm
        dspf.Options = mOptions
        dspf.Raw = mRaw
        dspf.DataSize = mDataSize
        dspf.Data = mData
        Return dspf
    End Function
End Class
