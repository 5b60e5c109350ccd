' Defines a Basic print vector that can be built from another PrintVector, shown as a ListView row
' or TreeNode, and cloned. Constants give relative XML paths, and the nested classes are plain
' data holders, with BASICHELP sortable by Name.
Imports Dallaza.Dictionary
Imports Dallaza.Print

Public Class Basic
    Inherits PrintVector

    Public Const BASIC_FOLDER As String = "Basic"
    Public Const BASIC_XML_FILE As String = BASIC_FOLDER & "\Basic.xml"
    ''' <summary>
    ''' Formatting with a version, e.g. String.Format(BASIC_XML_FILE_VER, BASIC_DEFAULT_VERSION),
    ''' gives "Basic\Basic100.xml".
    ''' </summary>
    Public Const BASIC_XML_FILE_VER As String = BASIC_FOLDER & "\Basic{0}.xml"
    Public Const BASIC_DEFAULT_VERSION As Integer = 100

#Region "Classes"

    Public Class XSLSTYLE

        Public Name As String
        Public Value As String

        Public Sub New()
        End Sub

    End Class

    Public Class BASICHELP
        Implements IComparable

        Public Name As String
        Public Insert As String
        Public InsertIndex As Integer
        Public InsertData As String ' Da inserire prima della finestra modale
        Public InsertDataParam As String
        Public Help As String
        Public Style As String

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Orders by Name using VB string operators; any non-BASICHELP argument compares as equal
        ''' rather than throwing.
        ''' </summary>
        Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim other As BASICHELP
            If TypeOf obj Is BASICHELP Then
                other = CType(obj, BASICHELP)
                If Name > other.Name Then
                    Return 1
                ElseIf Name < other.Name Then
                    Return -1
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Function

    End Class

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal pv As PrintVector)
        MyBase.New()
        ' Copies ID, name, scale, data, printer and term from pv, but forces Intervals to empty,
        ' Number to BASIC_VECTOR and Raw to True; Notes and Options are not taken from pv.
        Me.m_ID = pv.ID
        Me.m_Intervals = ""
        Me.m_Name = pv.Name
        Me.m_Number = PrintVector.BASIC_VECTOR
        Me.m_Scale = pv.Scale
        Me.mData = pv.Data
        Me.mDataSize = pv.DataSize
        Me.mPrinter = pv.Printer
        Me.mPrinterObj = pv.PrinterObj
        Me.mRaw = True
        Me.mTerm = pv.Term
    End Sub

    Public Overrides ReadOnly Property ListItem(Optional ByVal objroot As Object = Nothing) As ListViewItem
        Get
            ' A new item is built on every read; Tag maps a selected row back to this Basic, and
            ' image index 16 matches Node's icon.
            Dim lvt As New ListViewItem
            lvt.Text = Me.m_Name
            lvt.SubItems.Add(Me.m_Notes)
            lvt.ImageIndex = 16
            lvt.Tag = Me
            Return lvt
        End Get
    End Property

    Public Overrides ReadOnly Property Node() As System.Windows.Forms.TreeNode
        Get
            Dim tn As New TreeNode(m_Name)
            tn.Tag = Me
            tn.ImageIndex = 16
            tn.SelectedImageIndex = 16
            Return tn
        End Get
    End Property

    Public Overrides Function Clone() As PrintVector
        ' Returns a Basic typed as PrintVector, so callers of the base Clone still get a Basic at
        ' run time.
        Dim pv As New Basic
        pv.Name = Name
        pv.Notes = Notes
        pv.Number = Number
        pv.Scale = Me.Scale
        pv.ID = ID
        pv.Printer = Printer
        pv.PrinterObj = PrinterObj
        Dim rows = pv.PrintRows
        pv.Numbers = Numbers
        pv.Intervals = Intervals
        pv.Term = mTerm
        pv.Options = mOptions
        pv.Raw = mRaw
        pv.DataSize = mDataSize
        pv.Data = mData
        Return pv
    End Function

End Class
