' Downloads the scale's setup memory as a sequence of Motorola-style S-record frames. Start
' selects the flash setup area with an AREA command and may raise the link to 115200 baud. It then
' asks CommandReadSetupFrame for one G2 request after another, checks each reply with
' CheckMotFrame and passes the growing text to OnProgress. When the flash range is exhausted and
' RAM intervals were given, it closes the area, restores the link, opens the RAM area and reads
' each interval, shifting addresses with MotAddFrameAddress. The joined frames end up in
' mResponse, and the port and baud rate are put back at the end.
Imports Dallaza.Communication

''' <summary>
''' Classe riservata alla lettura delle Setup raw data
''' </summary>
''' <remarks></remarks>
Public Class CommCommandReadSetup : Inherits CommCommand
    ''' <summary>
    ''' An inclusive address range in a combined address space where RAM follows the flash setup;
    ''' Start subtracts the flash size before requesting it and adds it back to each reply.
    ''' </summary>
    Structure RAMINTERVAL
        Dim FromAdd As Integer
        Dim ToAdd As Integer
    End Structure
    Private m_ramintervals() As RAMINTERVAL
   
    Public Sub New(ByVal CommPort As Dallaza.Communication.CommPort, ByVal ramintervals() As RAMINTERVAL)
        MyBase.New(CommPort, "READ SETUP", "")
        ' Start uses this as the longest silence, in milliseconds, allowed after a request or
        ' after the last received characters before a retry.
        MyBase.TimeOut = 1000
        MyBase.ResponsePattern = ""

        m_ramintervals = ramintervals
    End Sub

    ''' <summary>
    ''' Reads the flash setup area, then each RAM interval, passing every accepted frame to
    ''' OnProgress. It blocks until finished, leaves the result in mResponse and sets Done on every
    ''' path.
    ''' </summary>
    Public Overrides Sub Start()

        Dim ByFrameInterval As Integer, CurrentBytes As Integer
        Dim TotalBytes As Integer, iframe As Integer
        Dim hStringBuilder As New Text.StringBuilder("")
        Dim hStartTime As Double
        Dim iReadBytes As String, lAttempts As Integer
        Dim sCurrentFrame As String
        Dim bOpen As Boolean
        Dim lRAM As Integer = -1, hTimeOut As Double


        ' A closed port is opened here, after waiting while another command holds it, and is
        ' closed again at the end; a port that is already open stays open.
        If (mCommPort.IsOpen = False) Then
            Do While Dallaza.Communication.CommPort.AlreadyInUse
                System.Windows.Forms.Application.DoEvents()
            Loop
            mCommPort.Open()
            bOpen = True
        End If

        Dim bByteSent As Boolean = False, idFrame As Integer = 0
        Dim iFromReadAdd As Integer, iToReadAdd As Integer, sframeResponse As String = "", ScaleResponse As String = ""
        Dim bFrameResponse As Boolean = True, bfirstByte As Boolean = False
        Dim sScaleResponse As String, comCommandS1 As CommCommandVer
        Dim iRemovingBytes As Integer, NewFrame As Integer
        Dim Baud As Integer, sAddIncrement As Integer
        Dim CommandReadFrame As CommandReadSetupFrame
        Dim comCommandClose As CommCommandCloseSetupArea

        lAttempts = 5
        Dim comCommandSetupFlash As CommCommandSetSetupFlashArea
        Dim iExitLoop As Integer = 0
        Dim comCommandSetHighBaud As CommCommandSetHighBaudRate, iBauds As Integer

        ' Original baud rate, restored whenever the link was switched to 115200.
        iBauds = CType(mCommPort, Dallaza.Communication.SerialPort).Port232.BaudRate

        lAttempts = 3
        ' Counting down from 3 while the counter stays at or above zero allows up to four AREA,1
        ' attempts.
        Do
            comCommandSetupFlash = New CommCommandSetSetupFlashArea(mCommPort)
            comCommandSetupFlash.Start(2000)
            '<------------------->
            Do Until comCommandSetupFlash.Done = True
                System.Threading.Thread.Sleep(100)
            Loop
            lAttempts -= 1
        Loop While comCommandSetupFlash.LastException.Number <> 0 AndAlso lAttempts >= 0

        ' Reading happens only after a successful area selection; otherwise that exception becomes
        ' this command's result, and the close command at the end is still sent.
        If (comCommandSetupFlash.LastException.Number = LastClientException.NoError) Then

            ' The switch is tried only when the link is not already at 115200 and dont_TryBaud is
            ' False.
            If (dont_TryBaud = False) AndAlso (iBauds <> 115200) Then 'Set High Baud
                comCommandSetHighBaud = New CommCommandSetHighBaudRate(mCommPort)
                comCommandSetHighBaud.Start()
                Do Until comCommandSetHighBaud.Done = True
                    System.Threading.Thread.Sleep(100)
                Loop

                If comCommandSetHighBaud.LastException.Number <> LastClientException.NoError Then
                    ' BAUD4 was refused: the scale is given three seconds, by busy-waiting, and
                    ' reading continues at the original rate.
                    hStartTime = Microsoft.VisualBasic.Timer
                    Do
                    Loop Until (Math.Abs(Microsoft.VisualBasic.Timer - hStartTime) >= 3)
                Else
                    ' After the switch, a version command with two tries checks that the scale
                    ' answers at the new rate.
                    mCommPort.SetBaudRate(115200)
                    Dim numTry As Integer = 2
                    comCommandS1 = New CommCommandVer(mCommPort)
                    Do
                        comCommandS1 = New CommCommandVer(mCommPort)
                        comCommandS1.Start(300)
                        '<------------------->
                        Do Until comCommandS1.Done = True
                            System.Threading.Thread.Sleep(100)
                        Loop
                        numTry -= 1
                    Loop While comCommandS1.LastException.Number <> 0 And numTry > 0

                    ' With no answer at 115200, the original rate comes back and dont_TryBaud is
                    ' set so later baud checks in this method skip the switch. The link is then
                    ' retested twice, with a three-second pause if the scale is still silent.
                    If comCommandS1.LastException.Number <> 0 Then
                        mCommPort.SetBaudRate(iBauds)
                        dont_TryBaud = True
                        numTry = 2
                        Do
                            comCommandS1 = New CommCommandVer(mCommPort)
                            comCommandS1.Start(300)
                            '<------------------->
                            Do Until comCommandS1.Done = True
                                System.Threading.Thread.Sleep(100)
                            Loop
                            numTry -= 1
                        Loop While comCommandS1.LastException.Number <> 0 And numTry > 0

                        If comCommandS1.LastException.Number <> 0 Then
                            System.Threading.Thread.Sleep(3000)
                        End If
                    End If
                End If
            End If

            iFromReadAdd = comCommandSetupFlash.FromReadAdd
            iToReadAdd = comCommandSetupFlash.ToReadAdd
            ' Counts addresses 0 to ToReadAdd, whatever FromReadAdd is. It sizes the expected
            ' length and is also the offset between flash addresses and RAM interval addresses.
            TotalBytes = iToReadAdd + 1
            '<-------------------------------------------------------------------------------------->
            '<Step 4: Ricevo il Setup e passo a parsarlo
            '<-------------------------------------------------------------------------------------->
            CommandReadFrame = New CommandReadSetupFrame(iFromReadAdd, iToReadAdd)
            '<-------------------------------------------------------------------------------------->
            ' calcolo la quantità di bytes da passare in basso
            ' in caso di mssg non completo
            '<-------------------------------------------------------------------------------------->

            Dim iLengthRamArea As Integer = 0
            ' Each reply line takes 14 characters besides data (S2, count, six address digits,
            ' checksum, CR LF) plus two per byte. With 32 bytes per frame, 100 bytes give 3 × (64
            ' + 14) = 234 plus 4 × 2 + 14 = 22, so 256. The partial term is added even when the
            ' remainder is zero.
            If IsNothing(m_ramintervals) = False Then
                For iMRI As Integer = 0 To m_ramintervals.Length - 1
                    Dim iLen As Integer = m_ramintervals(iMRI).ToAdd - m_ramintervals(iMRI).FromAdd + 1
                    iLengthRamArea += ((iLen \ CommandReadFrame.AdditionalAddress) * (CommandReadFrame.AdditionalAddress * 2 + 12 + 2) + (iLen Mod CommandReadFrame.AdditionalAddress) * 2 + 12 + 2)
                Next iMRI
            End If

            ' Expected length of all replies, flash plus RAM, passed with every progress event.
            iRemovingBytes = ((TotalBytes \ CommandReadFrame.AdditionalAddress) * (CommandReadFrame.AdditionalAddress * 2 + 12 + 2) + (TotalBytes Mod CommandReadFrame.AdditionalAddress) * 2 + 12 + 2) + iLengthRamArea

            lAttempts = 5
            Do Until m_Done = True
                If (mCommPort.IsOpen = True) Then
                    ' A new request is built only after the previous reply was accepted; on a
                    ' timeout the same request text is resent.
                    If bFrameResponse Then
                        'invio la frame
                        sframeResponse = CommandReadFrame.GetFrame()

                        bFrameResponse = False
                    End If
                    'invio la frame di richiesta allo scale
                    If sframeResponse <> "" Then

                        If (bByteSent = False) Then 
                            Dim comCommandSendFrame As CommCommandSend
                            comCommandSendFrame = New CommCommandSend(mCommPort, sframeResponse)
                            comCommandSendFrame.Start()
                            Do Until comCommandSendFrame.Done = True
                                System.Threading.Thread.Sleep(10)
                            Loop
                            ' The timer starts only after a successful send; if sending fails,
                            ' bByteSent stays False and the next pass sends again.
                            If comCommandSendFrame.LastException.Number = LastClientException.NoError Then
                                hStartTime = Microsoft.VisualBasic.Timer : bByteSent = True
                            End If
                            ' Clearing here drops characters left from an earlier attempt.
                            ScaleResponse = "" 'resetto il buffer
                        End If
                        'ricevo le risposta da parte della bilancia, fino alla fine del mssg
                        If bByteSent Then
                            iReadBytes = mCommPort.Read()
                        Else
                            iReadBytes = ""
                        End If

                        If (iReadBytes.Length > 0) Then
                            ScaleResponse &= iReadBytes
                            ' The timer restarts on each chunk, so TimeOut measures silence, not
                            ' the whole reply time.
                            hStartTime = Microsoft.VisualBasic.Timer
                        End If

                        sCurrentFrame = ScaleResponse '(add485 <S2<len<add><chk[IO:numBytes]
                        ' With an RS-485 address set, the reply starts with two address
                        ' characters, which are dropped before validation.
                        If CType(mCommPort, Dallaza.Communication.SerialPort).Port232.Address485 >= 0 AndAlso ScaleResponse.Length > 2 Then
                            sCurrentFrame = ScaleResponse.Substring(2)
                        End If

                        ' A frame counts only when CheckMotFrame accepts the whole text, including
                        ' the final CR LF; partial replies keep accumulating.
                        If CheckMotFrame(sCurrentFrame) = True Then
                            ' During the RAM phase the address of the accepted frame is raised by
                            ' TotalBytes before it is appended.
                            ScaleResponse = sCurrentFrame

                            '<------------>
                            'fintanto che legge il set-up bisogna modificare 
                            'l'indirizzo a cui corrisponde il frame di lettura.
                            'trasforma gli indirizzi, aggiungendo il focus address
                            If lRAM >= 0 Then ScaleResponse = CommCommandReadSetup.MotAddFrameAddress(ScaleResponse, TotalBytes)
                            '------------------->
                            ' ScaleResponse è la risposta ricevuta dalla scala
                            hStringBuilder.Append(ScaleResponse)
                            '<compila il messaggio da mandare al CommandProgessHandle
                            OnProgress(New Dallaza.Communication.CommCommandProgressEventArgs(hStringBuilder, iRemovingBytes))

                            ' Accepting a frame requests the next one and restores five retries
                            ' for it.
                            bByteSent = False 'resetto la variabile e chiedo al sistema un nuovo frame
                            bFrameResponse = True
                            lAttempts = 5
                        ElseIf Math.Abs(Microsoft.VisualBasic.Timer - hStartTime) * 1000 > MyBase.TimeOut Then
                            ' After five resends the frame is abandoned: a reply starting with
                            ' ERR03 is reported as AlreadyInSetup, anything else as
                            ' ScaleNotResponding, and the loop exits without setting mResponse.
                            If lAttempts = 0 Then
                                If sCurrentFrame.StartsWith("ERR03") Then
                                    mException = New Dallaza.Communication.CommCommandException(Dallaza.Communication.CommCommandException.Errors.AlreadyInSetup)
                                Else
                                    mException = New Dallaza.Communication.CommCommandException(Dallaza.Communication.CommCommandException.Errors.ScaleNotResponding)
                                End If
                                OnTimeout()
                                'se è raggiunto il numero massimo di tentativi durante l'invio delle frames, esce
                                Exit Do
                            Else
                                ' Only the send is repeated, with the same request text, so each
                                ' frame goes out at most six times.
                                lAttempts -= 1 : bByteSent = False  'tornando qui ricontrolla se la frame precedente è stata gia data risposta
                            End If
                        End If
                    ElseIf IsNothing(m_ramintervals) = False Then
                        ' lRAM below zero means the flash range has just ended and the RAM phase
                        ' has not started.
                        If lRAM < 0 Then
                            '<---------------------->
                            ' chiude
                            Dim iAttempts As Integer = 3
                            Do
                                comCommandClose = New CommCommandCloseSetupArea(mCommPort)
                                comCommandClose.Start(5000)
                                '<------------------->
                                Do Until comCommandClose.Done = True
                                    System.Threading.Thread.Sleep(100)
                                Loop
                                iAttempts -= 1
                            Loop While comCommandClose.LastException.Number <> 0 AndAlso iAttempts <> 0

                            ' On GSM the port is closed and reopened around the 2.5-second pause;
                            ' otherwise a raised baud rate is set back to the original.
                            If CType(mCommPort, Dallaza.Communication.SerialPort).Port232.CommunicationMedia = Rs232.ComMedia.GSM Then
                                mCommPort.Close()
                            ElseIf (dont_TryBaud = False) AndAlso (iBauds <> 115200) Then
                                mCommPort.SetBaudRate(iBauds) 'ripristino Baud 232
                            End If

                            System.Threading.Thread.Sleep(2500)

                            If CType(mCommPort, Dallaza.Communication.SerialPort).Port232.CommunicationMedia = Rs232.ComMedia.GSM Then
                                mCommPort.Open()
                            End If

                            WaitScaleReady()

                            ' The baud switch is repeated for the RAM phase, this time without the
                            ' version check.
                            If (dont_TryBaud = False) AndAlso (iBauds <> 115200) Then
                                comCommandSetHighBaud = New CommCommandSetHighBaudRate(mCommPort)
                                comCommandSetHighBaud.Start()

                                Do Until comCommandSetHighBaud.Done = True
                                    System.Threading.Thread.Sleep(100)
                                Loop

                                If comCommandSetHighBaud.LastException.Number <> LastClientException.NoError Then
                                    hStartTime = Microsoft.VisualBasic.Timer
                                    Do
                                    Loop Until (Math.Abs(Microsoft.VisualBasic.Timer - hStartTime) >= 3)
                                Else
                                    mCommPort.SetBaudRate(115200)
                                End If
                            End If

                            iAttempts = 3
                            Dim comCommandOpenRam As CommCommandSetSetupRamArea

                            ' Selects the RAM area with up to three attempts; failure ends the
                            ' read with that exception.
                            Do
                                comCommandOpenRam = New CommCommandSetSetupRamArea(mCommPort)
                                comCommandOpenRam.Start(2000)
                                '<------------------->
                                Do Until comCommandOpenRam.Done = True
                                    System.Threading.Thread.Sleep(100)
                                Loop
                                iAttempts -= 1
                            Loop While comCommandOpenRam.LastException.Number <> 0 AndAlso iAttempts <> 0

                            If comCommandOpenRam.LastException.Number = LastClientException.NoError Then
                                lRAM = 0
                                ' lRAM = 0 marks the RAM phase, which turns on the address shift
                                ' for replies.
                                CommandReadFrame = New CommandReadSetupFrame(m_ramintervals(lRAM).FromAdd - TotalBytes, m_ramintervals(lRAM).ToAdd - TotalBytes)
                                bFrameResponse = True : bByteSent = False
                                lAttempts = 5
                            Else
                                mException = comCommandOpenRam.LastException
                                Exit Do
                            End If
                        Else
                            ' Moves to the next interval; after the last one the collected frames
                            ' become mResponse.
                            lRAM += 1
                            If lRAM < m_ramintervals.Length Then
                                CommandReadFrame = New CommandReadSetupFrame(m_ramintervals(lRAM).FromAdd - TotalBytes, m_ramintervals(lRAM).ToAdd - TotalBytes)
                                bFrameResponse = True : bByteSent = False
                                lAttempts = 5
                            Else
                                m_Done = True : mResponse = hStringBuilder.ToString
                            End If
                        End If
                    Else
                        ' Without RAM intervals the read ends as soon as the flash range is
                        ' exhausted.
                        m_Done = True : mResponse = hStringBuilder.ToString
                    End If
                Else
                    mException = New Dallaza.Communication.CommCommandException(Dallaza.Communication.CommCommandException.Errors.ScaleNotResponding)
                    Exit Do
                End If
            Loop
        Else
            mException = comCommandSetupFlash.LastException
        End If

        ' Every path, failures included, sends the close command once more and waits for it.
        comCommandClose = New CommCommandCloseSetupArea(mCommPort)
        comCommandClose.Start(2000)

        Do Until comCommandClose.Done = True
            System.Threading.Thread.Sleep(100)
        Loop
        '<------------------------------------------------------------------------------------>
        If bOpen Then
            ' A port opened here is closed; a port that was already open only gets its original
            ' baud rate back if it had been raised.
            mCommPort.Close()
        ElseIf dont_TryBaud = False AndAlso iBauds <> 115200 Then
            mCommPort.SetBaudRate(iBauds)
        End If
        m_Done = True

    End Sub

    ''' <summary>
    ''' Sends up to ten version commands, each allowed 5000 ms, and returns after the first answer
    ''' or the tenth failure without reporting which.
    ''' </summary>
    Private Sub WaitScaleReady()
        Dim commver As CommCommandVer
        Dim attempt As Integer = 10


        'sent test communication dummy command
        Do
            commver = New CommCommandVer(mCommPort)
            commver.Start(5000)

            Do Until commver.Done = True
                System.Threading.Thread.Sleep(500)
            Loop

            attempt -= 1
        Loop While commver.LastException.Number <> 0 AndAlso attempt > 0
    End Sub

    ''' <summary>
    ''' Accepts an S0, S2 or S8 line ending in CR LF. The two hex digits after the header count
    ''' address, data and checksum bytes, so without CR LF the text must be 4 + 2 × count
    ''' characters: a 32-byte S2 frame has count 3 + 32 + 1 = 36 (hex 24) and 76 characters.
    ''' </summary>
    Public Function CheckMotFrame(ByVal frame As String) As Boolean  'verbose version
        Dim correct As Boolean = False
        If frame.Length > 2 AndAlso frame.Substring(frame.Length - 2, 2) = vbCrLf Then
            frame = frame.Substring(0, frame.Length - 2)
            If frame.Length >= (2 + 2 + 2) Then
                Dim motHeader As String
                motHeader = frame.Substring(0, 2)
                If motHeader = "S0" Or motHeader = "S2" Or motHeader = "S8" Then
                    Dim strLen As String = frame.Substring(2, 2)
                    Dim IntLen As Integer = CInt("&H" & strLen)
                    If frame.Length = (2 + 2 + (2 * (IntLen))) Then
                        ' The checksum covers the count byte through the last data byte; Hex gives
                        ' upper case without padding, so the pad turns A into "0A", and a
                        ' lower-case checksum in the frame does not match.
                        Dim chkMot As String = Hex(CheckSumMot.Calculate(frame.Substring(2, 2 * (IntLen))))
                        If chkMot.Length < 2 Then chkMot = "0" & chkMot
                        If chkMot = frame.Substring(frame.Length - 2, 2) Then
                            correct = True
                        End If
                    End If
                End If
            End If
        End If


        Return correct
    End Function

    ''' <summary>
    ''' Rewrites a complete frame ending in CR LF: the six address digits at position 4 are raised
    ''' by AddValue, the data is kept and the checksum is recomputed. Address 000040 plus 256 gives
    ''' 000140, and the count byte is unchanged. A sum above FFFFFF makes the padding count
    ''' negative, and New String then throws.
    ''' </summary>
    Shared Public Function MotAddFrameAddress(ByVal Frame As String, ByVal AddValue As Integer) As String
        Dim strStarAdd, strAdd As String, sNewFrame As String
        strStarAdd = Frame.Substring(4, 6)
        strAdd = Hex(CInt("&H" & strStarAdd) + AddValue)
        strAdd = New String("0", 6 - strAdd.Length) & strAdd
        ' Length - 14 leaves out the 10-character header, the two checksum digits and CR LF.
        sNewFrame = Frame.Substring(0, 4) & strAdd & Frame.Substring(10, Frame.Length - 14)
        Dim strChk As String = Hex(CheckSumMot.Calculate(sNewFrame.Substring(2)))
        strChk = New String("0", 2 - strChk.Length) & strChk
        Return sNewFrame & strChk & vbCrLf
    End Function

End Class
