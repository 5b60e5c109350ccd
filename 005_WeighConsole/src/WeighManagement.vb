' Polls a scale over a serial port on a one-shot 200 ms timer and raises GotResponse with each
' non-empty weight reading. When AskPID is set, it instead raises one GotPID with an alibi record
' laid out by AlibiFields. Each tick restarts the timer only while polling is enabled, so ticks
' never overlap. StopWeiReq clears that flag under the shared lock, then waits for a running tick
' to finish.
Imports Dallaza.Communication

Public Class WeighManagement
    Dim WithEvents mTimer As Timers.Timer

    Private m_Serial As SerialPort
    Private ClosePortFlag As Boolean


    ''' <summary>
    ''' True while a tick is doing scale work; StopWeiReq waits on it.
    ''' </summary>
    Dim bFlag As Boolean = False

    Dim bEnabled As Boolean = True

    ''' <summary>
    ''' Guards bEnabled and the setting of bFlag, so a stop cannot fall between a tick's enabled
    ''' check and its busy mark.
    ''' </summary>
    Private ReadOnly mLock As New Object

    Private mAskPID As Boolean
    Private mUnit As Boolean
    Private mAlibiFields As String

    Private mS As New Scale

    Public Event GotResponse(ByVal resp As String, ByVal stable As Boolean)
    Public Event GotPID(ByVal rest As String)


    Public Sub StopWeiReq()
        SyncLock mLock
            bEnabled = False
        End SyncLock
        ' Each pass sets StopCom so a blocking scale call can end early, and pumps messages while
        ' waiting for the tick to clear bFlag.
        While bFlag
            mS.StopCom = True
            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        End While

    End Sub
    Public Sub StartWeiReq()
        bEnabled = True
        Me.mTimer.Enabled = True

        mTimer.Start()
    End Sub

    Sub New(ByVal port As SerialPort)

        m_Serial = port

        mTimer = New Timers.Timer(200)

        ' One-shot timer: the Elapsed handler restarts it, so the next poll begins 200 ms after
        ' the previous one ends.
        mTimer.AutoReset = False
        mTimer.Enabled = True

    End Sub

    Public ReadOnly Property WeightEnabled() As Boolean
        Get
            Return bEnabled
        End Get
    End Property

    Private Sub mTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mTimer.Elapsed
        Dim bRun As Boolean
        SyncLock mLock
            bRun = bEnabled
            If bRun Then bFlag = True
        End SyncLock
        If bRun Then
            Try

                Dim sValue As String


                ' A PID request replaces the weight read for one tick and is cleared afterwards,
                ' even when no record came back.
                If mAskPID Then

                    Dim alibiPID As Scale.ALIBI_VALUE = mS.GetAlibiPID(m_Serial)

                    Dim sTare As String

                    If alibiPID IsNot Nothing Then

                        If alibiPID.TareWeight.Preset Then
                            sTare = "PT"
                        Else
                            sTare = " T"
                        End If
                        sValue = FAlibiFields.FormatPid(mAlibiFields, alibiPID.GrossWeight.NumScale.ToString, alibiPID.GrossWeight.ToString(False), alibiPID.TareWeight.ToString(False), alibiPID.GrossWeight.UM, sTare, alibiPID.PidValue)

                    Else

                        ' An empty string tells GotPID handlers that no alibi record was read.
                        sValue = ""

                    End If

                    mAskPID = False
                    RaiseEvent GotPID(sValue)
                Else
                    sValue = mS.GetWeight(m_Serial)
                    ' After each weight read, a port with a nonzero number that is open and
                    ' reports an access-denied error is closed.
                    If m_Serial.Port <> 0 Then
                        If m_Serial.IsOpen Then
                            If m_Serial.Port232.AccessDeniedError Then m_Serial.Close()
                        End If
                    End If

                    ' Empty readings raise no event; a "-" reading also cancels any pending PID
                    ' request.
                    If sValue <> "" Then
                        RaiseEvent GotResponse(sValue, mS.Stable)
                        If sValue = "-" Then
                            mAskPID = False
                        End If
                    End If

                End If

            Catch ex As Exception
            End Try




            ' Restarting under the lock means a StopWeiReq that has already taken the lock
            ' prevents the restart.
            SyncLock mLock
                If bEnabled Then
                     Try

                         StartWeiReq()

                     Catch ex As Exception
                     End Try
                 Else


                End If
            End SyncLock
            ' Cleared last, which releases a StopWeiReq that is waiting.
            bFlag = False
        End If

    End Sub


    ''' <summary>
    ''' Stops polling first, so the timer is closed only after any running tick ends.
    ''' </summary>
    Public Sub Dispose()
        StopWeiReq()
        mTimer.Close()
        mTimer.Dispose()
    End Sub
    Public Property AskPID() As Boolean
        Get
            Return mAskPID
        End Get
        Set(ByVal value As Boolean)
            mAskPID = value
        End Set
    End Property
    Public Property Unit() As Boolean
        Get
            Return mUnit
        End Get
        Set(ByVal value As Boolean)
            mUnit = value
        End Set
    End Property
    Public Property AlibiFields() As String
        Get
            Return mAlibiFields
        End Get
        Set(ByVal value As String)
            mAlibiFields = value
        End Set
    End Property

End Class
