Imports System
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports Dallaza
Imports System.Windows.Forms

Partial Public Class Printer

#Region "Printer commands"

    ''' <summary>
    ''' Base for the command handlers. mCommand is the name matched as a prefix. Execute reports
    ''' whether the text was understood. A handler needing the next block as an argument sets
    ''' mProcessAgain on itself and on the printer.
    ''' </summary>
    Public MustInherit Class PrinterCommand

        ''' <summary>
        ''' Name of the command, matched as a prefix. Most handlers read their argument from the
        ''' text after mCommand.Length characters, while Normal and Reverse compare the whole block
        ''' against this name.
        ''' </summary>
        Friend mCommand As String
        ''' <summary>
        ''' Printer whose state fields the handler reads and changes, such as the line buffer, fonts
        ''' and style flags.
        ''' </summary>
        Friend mPrinter As Printer
        ''' <summary>
        ''' True from the call that defers a value until the call that receives the next block.
        ''' Execute checks it first to tell the two kinds of call apart.
        ''' </summary>
        Friend mProcessAgain As Boolean = False

        ''' <summary>
        ''' Receives the whole block, command name included. False means the text was not understood
        ''' and nothing was changed, except where a handler fails part way through.
        ''' </summary>
        Public MustOverride Function Execute(ByVal command_line As String) As Boolean

        ''' <summary>
        ''' "n" is fixed and must be above 0. "%n" is relative and must not be 0. The caller must
        ''' set fixed to True beforehand, because only "%" changes it. Returns False for non-numeric
        ''' text.
        ''' </summary>
        Public Function GetParameter(ByVal param As String, ByRef fixed As Boolean, ByRef param_value As Integer) As Boolean
            ' Strips a leading "%", converts the rest with CInt, then checks it against the mode.
            ' For example, "%-2" gives fixed False and -2, which is accepted. "0" and "%0" are
            ' both rejected.
            Dim parsed As Boolean = False
            If param.Substring(0, 1) = "%" Then
                fixed = False
                param = param.Substring(1)
            End If
            ' A digit string beyond the Integer range throws here and returns False, leaving
            ' param_value as it was.
            Try
                param_value = CInt(param)
            Catch ex As Exception
                Return parsed
            End Try
            If (fixed = True AndAlso param_value > 0) OrElse (fixed = False AndAlso param_value <> 0) Then
                parsed = True
            End If
            Return parsed
        End Function

    End Class

    ''' <summary>
    ''' Font(n) selects the nth loaded font, 1-based, and only before any glyph on the current line.
    ''' For example, "Font(2)" selects index 1.
    ''' </summary>
    Private Class PrinterCommandFont
        Inherits PrinterCommand

        Public Sub New(ByVal cmd As String, ByVal prn As Printer)
            mCommand = cmd
            mPrinter = prn
        End Sub

        ''' <summary>
        ''' Parses "(n)" after the name and, if n is in range, stores the 0-based index on the
        ''' printer for later glyphs.
        ''' </summary>
        Public Overrides Function Execute(ByVal command_line As String) As Boolean
            Dim parsed As Boolean = False
            ' The length check makes sure some text follows the name before Substring is used.
            If mPrinter.mStartline = True AndAlso command_line.Length > mCommand.Length Then
                ' The pattern is not anchored, so it finds the first "(digits)" anywhere after the
                ' name.
                Dim rgx As New Regex("\((?<param>\d+)\)")
                Dim param As String = command_line.Substring(mCommand.Length)
                Dim match As Match = rgx.Match(param)
                If match.Success = True Then
                    Dim sfont As String = match.Groups("param").Value
                    Dim nfont As Integer
                    ' Digits beyond the Integer range throw, and the call returns False.
                    Try
                        nfont = CInt(sfont)
                    Catch ex As Exception
                        Return parsed
                    End Try
                    ' Converts to 0-based. Font(0) becomes -1 and fails the bounds check below.
                    nfont -= 1
                    If nfont >= 0 AndAlso nfont < mPrinter.mPresentFonts.Length Then
                        mPrinter.mPresentFontIndex = nfont
                        parsed = True
                    End If
                End If
            End If
            Return parsed
        End Function

    End Class

    ''' <summary>
    ''' Clears reverse only; underline keeps its state.
    ''' </summary>
    Private Class PrinterCommandNormal
        Inherits PrinterCommand

        Public Sub New(ByVal cmd As String, ByVal prn As Printer)
            mCommand = cmd
            mPrinter = prn
        End Sub

        Public Overrides Function Execute(ByVal command_line As String) As Boolean
            Dim parsed As Boolean = False
            ' Whole-block comparison, case-insensitive with the invariant culture. "NORMAL"
            ' matches, but "Normal(1)" does not.
            If command_line.ToUpper(CultureInfo.InvariantCulture) = mCommand.ToUpper(CultureInfo.InvariantCulture) Then
                mPrinter.mReverse = False
                parsed = True
            End If
            Return parsed
        End Function

    End Class

    ''' <summary>
    ''' Sets reverse, which stays on until a Normal block clears it. Like Normal, it accepts only
    ''' the bare name, in any case.
    ''' </summary>
    Private Class PrinterCommandReverse
        Inherits PrinterCommand

        Public Sub New(ByVal cmd As String, ByVal prn As Printer)
            mCommand = cmd
            mPrinter = prn
        End Sub

        Public Overrides Function Execute(ByVal command_line As String) As Boolean
            Dim parsed As Boolean = False
            If command_line.ToUpper(CultureInfo.InvariantCulture) = mCommand.ToUpper(CultureInfo.InvariantCulture) Then
                mPrinter.mReverse = True
                parsed = True
            End If
            Return parsed
        End Function

    End Class

    ''' <summary>
    ''' Only Underline(0) and Underline(1) are accepted.
    ''' </summary>
    Private Class PrinterCommandUnderline
        Inherits PrinterCommand

        Public Sub New(ByVal cmd As String, ByVal prn As Printer)
            mCommand = cmd
            mPrinter = prn
        End Sub

        ''' <summary>
        ''' Unlike Font, this has no start-of-line check, so underline can change in the middle of a
        ''' line.
        ''' </summary>
        Public Overrides Function Execute(ByVal command_line As String) As Boolean
            Dim parsed As Boolean = False
            Dim rgx As New Regex("\((?<param>\d+)\)")
            Dim param As String = command_line.Substring(mCommand.Length)
            Dim match As Match = rgx.Match(param)
            If match.Success = True Then
                Dim sund As String = match.Groups("param").Value
                Dim nund As Integer
                Try
                    nund = CInt(sund)
                Catch ex As Exception
                    Return parsed
                End Try
                If nund >= 0 AndAlso nund <= 1 Then
                    ' IIf returns Object, which is converted to Boolean on assignment.
                    mPrinter.mUnderline = IIf(nund > 0, True, False)
                    parsed = True
                End If
            End If
            Return parsed
        End Function

    End Class

    ''' <summary>
    ''' "(n)" gives n new lines. "(%-k)" takes the digit character k entries back, marks it not
    ''' drawn and uses its value. "(%k)" with k above 0 waits for the next block. For example, with
    ''' "3" just printed, Newline(%-1) gives Chr(51) = "3", which is 3 lines.
    ''' </summary>
    Private Class PrinterCommandNewline
        Inherits PrinterCommand

        Public Sub New(ByVal cmd As String, ByVal prn As Printer)
            mCommand = cmd
            mPrinter = prn
        End Sub

        ''' <summary>
        ''' Handles two kinds of call: the first parses the argument, and a deferred one receives
        ''' the block that follows it.
        ''' </summary>
        Public Overrides Function Execute(ByVal command_line As String) As Boolean
            Dim parsed As Boolean = False
            ' The printer calls back with the next block, because the first call left
            ' mProcessAgain set here and on the printer.
            If mProcessAgain = True Then
                mProcessAgain = False
                Dim num As Integer
                Try
                    ' The waiting block is a single character, so only one digit works; anything
                    ' else returns False.
                    num = Integer.Parse(command_line)
                Catch ex As Exception
                    Return parsed
                End Try
                ' Inserts the deferred count taken from the digit block.
                InsertNewLines(num)
                parsed = True
            Else
                Dim rgx As New Regex("\((?<param>(%|%-)?\d+)\)")
                Dim param As String = command_line.Substring(mCommand.Length)
                Dim match As Match = rgx.Match(param)
                If match.Success = True Then
                    Dim snl As String = match.Groups("param").Value
                    Dim fnl As Boolean = True
                    Dim nnl As Integer
                    Dim pnum As Integer
                    ' fnl starts True, so a plain "(n)" is fixed and "(0)" is rejected. Only a "%"
                    ' prefix switches to relative mode.
                    If GetParameter(snl, fnl, nnl) = True Then
                        If fnl = True Then
                            'fijo:
                            pnum = nnl
                        Else
                            'relativo:
                            If nnl < 0 Then
                                nnl = -nnl
                                ' mLineCars is the number of entries on the current line, so
                                ' mLineCars - nnl is a valid index only when nnl <= mLineCars. For
                                ' example, with 4 entries, %-1 reads index 3 and %-5 fails.
                                If mPrinter.mLineCars >= nnl Then
                                    ' Chr throws for a code outside its range, and the call
                                    ' returns False.
                                    Try
                                        ' A non-digit character gives 0, which only closes no
                                        ' lines.
                                        pnum = Val(Chr(mPrinter.mPresentLine(mPrinter.mLineCars - nnl).code))
                                    Catch ex As Exception
                                        Return parsed
                                    End Try
                                    ' The digit used as the argument is marked not valid so it is
                                    ' not drawn as text.
                                    mPrinter.mPresentLine(mPrinter.mLineCars - nnl).isvalid = False
                                Else
                                    Return parsed
                                End If
                            Else
                                ' The k in "%k" is not used as a value. The count comes from the
                                ' next block, which the printer sends back to this handler.
                                mProcessAgain = True
                                mPrinter.mProcessAgain = True
                                mPrinter.mLastPrinterCommand = Me
                            End If
                        End If
                        ' While waiting, nothing is inserted yet, but the call still reports True.
                        If mProcessAgain = False Then
                            InsertNewLines(pnum)
                        End If
                        parsed = True
                    End If
                End If
            End If
            Return parsed
        End Function

        Private Sub InsertNewLines(ByVal num As Integer)
            mPrinter.InsertTerminators(num)
        End Sub

    End Class

    ''' <summary>
    ''' EnableNewlineChar(i,0|1): i is 1-based in NEWLINE_CHARACTERS order and must name a
    ''' selectable entry. The change persists beyond this parse, because ParseBlocks does not reset
    ''' mNewLineChars.
    ''' </summary>
    Private Class PrinterCommandEnableNewLineChar
        Inherits PrinterCommand

        Public Sub New(ByVal cmd As String, ByVal prn As Printer)
            mCommand = cmd
            mPrinter = prn
        End Sub

        ''' <summary>
        ''' Turns one newline character on or off, by its 1-based position in the printer's table.
        ''' </summary>
        Public Overrides Function Execute(ByVal command_line As String) As Boolean
            Dim parsed As Boolean = False
            ' The pattern allows no spaces: "(3,1)" matches, but "(3, 1)" does not.
            Dim rgx As New Regex("\((?<newline_index>\d+),(?<enable>1|0)\)")
            Dim param As String = command_line.Substring(mCommand.Length)
            Dim match As Match = rgx.Match(param)
            If match.Success Then
                Dim snewline As String = match.Groups("newline_index").Value
                Dim senable As String = match.Groups("enable").Value
                ' AndAlso short-circuits, so the Nothing and range checks run before the array is
                ' indexed with i - 1.
                If Integer.Parse(snewline) > 0 AndAlso mPrinter.mNewLineChars IsNot Nothing AndAlso Integer.Parse(snewline) <= mPrinter.mNewLineChars.Length AndAlso mPrinter.mNewLineChars(Integer.Parse(snewline) - 1).selectable = True Then
                    ' Assigns the result of the comparison: "1" enables the character and "0"
                    ' disables it.
                    mPrinter.mNewLineChars(Integer.Parse(snewline) - 1).enabled = senable = "1"
                    parsed = True
                End If
            End If
            Return parsed
        End Function

    End Class

    ''' <summary>
    ''' RightDots(high,low,reverse,underline) inserts high * 256 + low dots. For example,
    ''' RightDots(%1,%1,1,0) followed by ChrW(1) and "," gives 1 * 256 + 44 = 300 dots.
    ''' </summary>
    Private Class PrinterCommandRightDots
        Inherits PrinterCommand

        ''' <summary>
        ''' The honor flags are kept on the instance because the dots may be inserted on a later,
        ''' deferred call.
        ''' </summary>
        Private mHonorReverse As Boolean
        Private mHonorUnderline As Boolean
        ''' <summary>
        ''' mDotsHigh and mDotsLow also persist between calls, and -1 marks a value still to be
        ''' read.
        ''' </summary>
        Private mDotsHigh As Integer
        Private mDotsLow As Integer

        Public Sub New(ByVal cmd As String, ByVal prn As Printer)
            mCommand = cmd
            mPrinter = prn
        End Sub

        ''' <summary>
        ''' Parses the four arguments and inserts dots once both counts are known. The first call
        ''' may defer one or both counts to the following blocks.
        ''' </summary>
        Public Overrides Function Execute(ByVal command_line As String) As Boolean
            Dim parsed As Boolean = False
            If mProcessAgain = True Then
                mProcessAgain = False
                ' Pending values are filled in order, high first and then low, each from its own
                ' following block.
                If mDotsHigh < 0 Then
                    ' Asc gives the code of the block's first character, for example ChrW(1),
                    ' which gives 1.
                    mDotsHigh = Asc(command_line)
                    If mDotsLow < 0 Then
                        ' Both counts were deferred. The high one is now filled, so the handler
                        ' waits again and reports True.
                        mProcessAgain = True
                        mPrinter.mProcessAgain = True
                        mPrinter.mLastPrinterCommand = Me
                        Return True
                    End If
                End If
                If mDotsLow < 0 Then
                    mDotsLow = Asc(command_line)
                End If
                ' For example, with high 0 and low 0 the result is 0, so nothing is inserted and
                ' the call returns False.
                Dim ndots As Integer = mDotsHigh * 256 + mDotsLow
                If ndots > 0 Then
                    InsertDots(ndots)
                    parsed = True
                End If
            Else
                ' -1 means the value is not yet known.
                mDotsHigh = -1
                mDotsLow = -1
                ' Both counts must carry "%" or "%-": "%-k" reads the code k entries back, and
                ' "%k" waits for the next block.
                Dim rgx As New Regex("\((?<ndots_high>(%|%-)\d+),(?<ndots_low>(%|%-)\d+),(?<honor_reverse>0|1),(?<honor_underline>0|1)\)")
                Dim param As String = command_line.Substring(mCommand.Length)
                Dim match As Match = rgx.Match(param)
                If match.Success Then
                    Dim sndotsh As String = match.Groups("ndots_high").Value
                    Dim sndotsl As String = match.Groups("ndots_low").Value
                    Dim shonor_reverse As String = match.Groups("honor_reverse").Value
                    Dim shonor_underline As String = match.Groups("honor_underline").Value
                    ' Only "1" turns each flag on, and both are fixed when the command is parsed.
                    mHonorReverse = shonor_reverse = "1"
                    mHonorUnderline = shonor_underline = "1"
                    Dim fndots As Boolean = True
                    Dim nndots As Integer
                    If GetParameter(sndotsh, fndots, nndots) = True Then
                        If fndots = True Then
                            'fixed:
                            mDotsHigh = nndots
                        Else
                            'relative:
                            If nndots < 0 Then
                                nndots = -nndots
                                If mPrinter.mLineCars >= nndots Then
                                    ' Unlike Newline, this uses the raw code, not the digit's
                                    ' value. For example, an entry with code 1 gives 1 and not 0.
                                    mDotsHigh = mPrinter.mPresentLine(mPrinter.mLineCars - nndots).code
                                    mPrinter.mPresentLine(mPrinter.mLineCars - nndots).isvalid = False
                                Else
                                    Return parsed
                                End If
                            Else
                                ' The high count stays -1 until the pending branch fills it from
                                ' the next block.
                                mProcessAgain = True
                                mPrinter.mProcessAgain = True
                                mPrinter.mLastPrinterCommand = Me
                            End If
                        End If
                    End If
                    ' The low count is handled the same way, in its own block, after the high one.
                    If GetParameter(sndotsl, fndots, nndots) = True Then
                        If fndots = True Then
                            'fixed:
                            mDotsLow = nndots
                        Else
                            'relative:
                            If nndots < 0 Then
                                nndots = -nndots
                                If mPrinter.mLineCars >= nndots Then
                                    ' The entry read as the low byte is also hidden from drawing.
                                    mDotsLow = mPrinter.mPresentLine(mPrinter.mLineCars - nndots).code
                                    mPrinter.mPresentLine(mPrinter.mLineCars - nndots).isvalid = False
                                Else
                                    Return parsed
                                End If
                            Else
                                mProcessAgain = True
                                mPrinter.mProcessAgain = True
                                mPrinter.mLastPrinterCommand = Me
                            End If
                        End If
                    End If
                End If
                ' Neither count is pending, so both are known and the dots can be inserted now.
                If mProcessAgain = False Then
                    Dim ndots As Integer = mDotsHigh * 256 + mDotsLow
                    If ndots > 0 Then
                        InsertDots(ndots)
                        parsed = True
                    End If
                Else
                    ' A wait for the next block counts as understood.
                    parsed = True
                End If
            End If
            Return parsed
        End Function

        ''' <summary>
        ''' Forwards the count together with the honor flags captured when the command was parsed.
        ''' </summary>
        Private Sub InsertDots(ByVal dots As Integer)
            mPrinter.InsertDots(dots, mHonorReverse, mHonorUnderline)
        End Sub

    End Class

#End Region

End Class
