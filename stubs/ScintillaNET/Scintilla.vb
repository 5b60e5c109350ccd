' Stand-in for ScintillaNET's Scintilla control (a code editor over the native Scintilla DLL, which
' Mono cannot load): a multi-line Windows Forms TextBox in a fixed-width font that edits for real,
' with the parts that 002_BelmeTix calls: Selection, UndoRedo (its own undo and redo stacks),
' Clipboard, FindReplace (FindNext, FindPrevious and a small find window), Indentation (simple smart
' indent), IsReadOnly, and the view settings EndOfLine, Whitespace, Margins, NativeInterface.UsePopUp
' and ConfigurationManager. A text box draws neither end-of-line and whitespace marks, nor margins,
' nor the colors of a language file, so those settings are kept but not drawn.
Namespace ScintillaNET

    Public Enum SearchFlags
        Empty = 0
        MatchCase = 4
    End Enum

    Public Enum WhitespaceMode
        Invisible = 0
        VisibleAlways = 1
    End Enum

    Public Enum EndOfLineMode
        CRLF = 0
        CR = 1
        LF = 2
    End Enum

    Public Enum SmartIndent
        None = 0
        Simple = 1
    End Enum

    Public Class Scintilla
        Inherits TextBox

        Private ReadOnly mUndo As New Stack(Of KeyValuePair(Of String, Integer))
        Private ReadOnly mRedo As New Stack(Of KeyValuePair(Of String, Integer))
        Private mLastText As String = ""
        Private mRestoring As Boolean

        Public ReadOnly Property Selection As EditorSelection
        Public ReadOnly Property UndoRedo As EditorUndoRedo
        Public ReadOnly Property Clipboard As EditorClipboard
        Public ReadOnly Property FindReplace As EditorFindReplace
        Public ReadOnly Property EndOfLine As New EditorEndOfLine
        Public ReadOnly Property Whitespace As New EditorWhitespace
        Public ReadOnly Property Indentation As New EditorIndentation
        Public ReadOnly Property Margins As New EditorMargins
        Public ReadOnly Property NativeInterface As EditorNativeInterface
        Public ReadOnly Property ConfigurationManager As New EditorConfigurationManager

        Public Sub New()
            Multiline = True
            AcceptsReturn = True
            AcceptsTab = True
            WordWrap = False
            HideSelection = False
            ScrollBars = ScrollBars.Both
            Font = New Font(FontFamily.GenericMonospace, 10.0F)
            Selection = New EditorSelection(Me)
            UndoRedo = New EditorUndoRedo(Me)
            Clipboard = New EditorClipboard(Me)
            FindReplace = New EditorFindReplace(Me)
            NativeInterface = New EditorNativeInterface(Me)
        End Sub

        Public Property IsReadOnly As Boolean
            Get
                Return [ReadOnly]
            End Get
            Set(ByVal value As Boolean)
                [ReadOnly] = value
            End Set
        End Property

        ''' <summary>Every change of the text can be undone: the text before it goes on the undo
        ''' stack before TextChanged is raised, so handlers see CanUndo already set.</summary>
        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            If Not mRestoring AndAlso Text <> mLastText Then
                mUndo.Push(New KeyValuePair(Of String, Integer)(mLastText, SelectionStart))
                mRedo.Clear()
            End If
            mLastText = Text
            MyBase.OnTextChanged(e)
        End Sub

        ''' <summary>Simple smart indent: a new line starts with the indentation of the line
        ''' before it.</summary>
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.Handled OrElse e.KeyChar <> ControlChars.Cr OrElse [ReadOnly] OrElse Indentation.SmartIndentType = SmartIndent.None Then Return
            Dim lineStart As Integer = Text.LastIndexOf(ControlChars.Lf, Math.Max(0, SelectionStart - 1)) + 1
            If SelectionStart = 0 Then lineStart = 0
            Dim indent As Integer = lineStart
            While indent < SelectionStart AndAlso (Text(indent) = " "c OrElse Text(indent) = ControlChars.Tab)
                indent += 1
            End While
            SelectedText = ControlChars.Lf & Text.Substring(lineStart, indent - lineStart)
            e.Handled = True
        End Sub

        Friend Sub Restore(ByVal from As Stack(Of KeyValuePair(Of String, Integer)), ByVal [to] As Stack(Of KeyValuePair(Of String, Integer)))
            If from.Count = 0 Then Return
            Dim state As KeyValuePair(Of String, Integer) = from.Pop()
            [to].Push(New KeyValuePair(Of String, Integer)(Text, SelectionStart))
            mRestoring = True
            Try
                Text = state.Key
                SelectionStart = Math.Min(state.Value, Text.Length)
            Finally
                mRestoring = False
            End Try
        End Sub

        Friend ReadOnly Property UndoStack As Stack(Of KeyValuePair(Of String, Integer))
            Get
                Return mUndo
            End Get
        End Property

        Friend ReadOnly Property RedoStack As Stack(Of KeyValuePair(Of String, Integer))
            Get
                Return mRedo
            End Get
        End Property
    End Class

    ''' <summary>The selection: Start and Length move it, Text reads or replaces it.</summary>
    Public Class EditorSelection
        Private ReadOnly mEditor As Scintilla

        Friend Sub New(ByVal editor As Scintilla)
            mEditor = editor
        End Sub

        ''' <summary>Moving the start past the end moves the end along with it.</summary>
        Public Property Start As Integer
            Get
                Return mEditor.SelectionStart
            End Get
            Set(ByVal value As Integer)
                Dim [end] As Integer = Math.Max(mEditor.SelectionStart + mEditor.SelectionLength, value)
                mEditor.Select(value, [end] - value)
            End Set
        End Property

        Public Property Length As Integer
            Get
                Return mEditor.SelectionLength
            End Get
            Set(ByVal value As Integer)
                mEditor.SelectionLength = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return mEditor.SelectedText
            End Get
            Set(ByVal value As String)
                mEditor.SelectedText = value
            End Set
        End Property
    End Class

    Public Class EditorUndoRedo
        Private ReadOnly mEditor As Scintilla

        Friend Sub New(ByVal editor As Scintilla)
            mEditor = editor
        End Sub

        Public ReadOnly Property CanUndo As Boolean
            Get
                Return mEditor.UndoStack.Count > 0
            End Get
        End Property

        Public ReadOnly Property CanRedo As Boolean
            Get
                Return mEditor.RedoStack.Count > 0
            End Get
        End Property

        Public Sub Undo()
            mEditor.Restore(mEditor.UndoStack, mEditor.RedoStack)
        End Sub

        Public Sub Redo()
            mEditor.Restore(mEditor.RedoStack, mEditor.UndoStack)
        End Sub

        ''' <summary>Forgets every change so far: the present text is where undo stops.</summary>
        Public Sub EmptyUndoBuffer()
            mEditor.UndoStack.Clear()
            mEditor.RedoStack.Clear()
        End Sub
    End Class

    Public Class EditorClipboard
        Private ReadOnly mEditor As Scintilla

        Friend Sub New(ByVal editor As Scintilla)
            mEditor = editor
        End Sub

        Public ReadOnly Property CanCut As Boolean
            Get
                Return mEditor.SelectionLength > 0 AndAlso Not mEditor.ReadOnly
            End Get
        End Property

        Public Sub Cut()
            mEditor.Cut()
        End Sub

        Public Sub Copy()
            mEditor.Copy()
        End Sub

        Public Sub Paste()
            mEditor.Paste()
        End Sub
    End Class

    ''' <summary>A stretch of the editor's text.</summary>
    Public Class Range
        Private ReadOnly mEditor As Scintilla

        Friend Sub New(ByVal editor As Scintilla, ByVal start As Integer, ByVal [end] As Integer)
            mEditor = editor
            Me.Start = start
            Me.End = [end]
        End Sub

        Public ReadOnly Property Start As Integer
        Public ReadOnly Property [End] As Integer

        Public ReadOnly Property Length As Integer
            Get
                Return [End] - Start
            End Get
        End Property

        Public Sub [Select]()
            mEditor.Select(Start, Length)
        End Sub
    End Class

    Public Class EditorFindReplace
        Private ReadOnly mEditor As Scintilla
        Private mWindow As Form

        Friend Sub New(ByVal editor As Scintilla)
            mEditor = editor
        End Sub

        ''' <summary>The first match after the selection, or from the top when wrap is set and
        ''' there is none below; Nothing when the text is not found.</summary>
        Public Function FindNext(ByVal searchString As String, ByVal wrap As Boolean, ByVal flags As SearchFlags) As Range
            If String.IsNullOrEmpty(searchString) Then Return Nothing
            Dim text As String = mEditor.Text
            Dim from As Integer = Math.Min(mEditor.SelectionStart + mEditor.SelectionLength, text.Length)
            Dim at As Integer = text.IndexOf(searchString, from, Comparison(flags))
            If at < 0 AndAlso wrap Then at = text.IndexOf(searchString, 0, Comparison(flags))
            Return If(at < 0, Nothing, New Range(mEditor, at, at + searchString.Length))
        End Function

        ''' <summary>The last match that ends before the selection starts, or from the bottom when
        ''' wrap is set and there is none above; Nothing when the text is not found.</summary>
        Public Function FindPrevious(ByVal searchString As String, ByVal wrap As Boolean, ByVal flags As SearchFlags) As Range
            If String.IsNullOrEmpty(searchString) Then Return Nothing
            Dim text As String = mEditor.Text
            Dim at As Integer = text.Substring(0, Math.Min(mEditor.SelectionStart, text.Length)).LastIndexOf(searchString, Comparison(flags))
            If at < 0 AndAlso wrap Then at = text.LastIndexOf(searchString, Comparison(flags))
            Return If(at < 0, Nothing, New Range(mEditor, at, at + searchString.Length))
        End Function

        Private Shared Function Comparison(ByVal flags As SearchFlags) As StringComparison
            Return If((flags And SearchFlags.MatchCase) = SearchFlags.MatchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Shows a small find window beside the editor: each click finds the next (or
        ''' previous) match, going round the text, and selects it.</summary>
        Public Sub ShowFind()
            If mWindow Is Nothing OrElse mWindow.IsDisposed Then
                mWindow = New Form With {.Text = "Find", .FormBorderStyle = FormBorderStyle.FixedToolWindow, .ShowInTaskbar = False,
                                         .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(300, 64)}
                Dim what As New TextBox With {.Location = New Point(8, 8), .Width = 284, .Text = mEditor.SelectedText}
                Dim matchCase As New CheckBox With {.Text = "Match case", .Location = New Point(8, 36), .AutoSize = True}
                Dim previous As New Button With {.Text = "Previous", .Location = New Point(124, 34), .Width = 80}
                Dim [next] As New Button With {.Text = "Next", .Location = New Point(212, 34), .Width = 80}
                Dim find = Sub(forward As Boolean)
                               Dim flags As SearchFlags = If(matchCase.Checked, SearchFlags.MatchCase, SearchFlags.Empty)
                               Dim r As Range = If(forward, FindNext(what.Text, True, flags), FindPrevious(what.Text, True, flags))
                               If r IsNot Nothing Then r.Select()
                           End Sub
                AddHandler [next].Click, Sub() find(True)
                AddHandler previous.Click, Sub() find(False)
                mWindow.Controls.AddRange(New Control() {what, matchCase, previous, [next]})
                mWindow.AcceptButton = [next]
            End If
            mWindow.Show(mEditor.FindForm())
            mWindow.Activate()
        End Sub
    End Class

    Public Class EditorEndOfLine
        Public Property IsVisible As Boolean
        Public Property Mode As EndOfLineMode = EndOfLineMode.LF
    End Class

    Public Class EditorWhitespace
        Public Property Mode As WhitespaceMode
    End Class

    Public Class EditorIndentation
        Public Property SmartIndentType As SmartIndent
    End Class

    Public Class EditorMargin
        Public Property Width As Integer
    End Class

    ''' <summary>The editor's margins, by number (0 is the line numbers' margin).</summary>
    Public Class EditorMargins
        Private ReadOnly mMargins As EditorMargin() = {New EditorMargin(), New EditorMargin(), New EditorMargin()}

        Default Public ReadOnly Property Item(ByVal index As Integer) As EditorMargin
            Get
                Return mMargins(index)
            End Get
        End Property
    End Class

    Public Class EditorNativeInterface
        Private ReadOnly mEditor As Scintilla

        Friend Sub New(ByVal editor As Scintilla)
            mEditor = editor
        End Sub

        ''' <summary>False leaves the editor without its own context menu, so a right click is
        ''' left to the MouseUp handlers.</summary>
        Public Sub UsePopUp(ByVal allowPopUp As Boolean)
            mEditor.ContextMenu = If(allowPopUp, Nothing, New ContextMenu())
        End Sub
    End Class

    ''' <summary>Where the editor's language file is and which language it holds.</summary>
    Public Class EditorConfigurationManager
        Public Property CustomLocation As String = ""
        Public Property Language As String = ""
    End Class

End Namespace
