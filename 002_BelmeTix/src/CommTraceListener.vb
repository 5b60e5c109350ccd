''' <summary>
''' Shows trace output in the shared LogTrace control. Write, WriteLine and Fail queue each message
''' under a lock on the queue, and a worker thread started on demand takes messages off one at a
''' time. The worker appends each message's text to LogTrace.Text, refreshes the control and sleeps
''' 50 ms between messages. Messages that arrive while LogTrace is unset or hidden are dropped
''' rather than queued.
''' </summary>
Public Class CommTraceListener
    Inherits System.Diagnostics.TraceListener

    Private m_MessageQueue As Queue
    Private m_Thread As Threading.Thread


    Private Class TraceMessage
        Public Message As String
        Public Detail As String

        Public Sub New(ByVal NewMessage As String, ByVal NewDetail As String)
            Message = NewMessage
            Detail = NewDetail
        End Sub
    End Class

    ''' <summary>
    ''' Shared by every instance, so all of them write to one control; while it is Nothing, messages
    ''' are discarded.
    ''' </summary>
    Public Shared LogTrace As ULogTrace

    Public Overrides Sub Write(ByVal message As String)
        PushMessage(message)
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        PushMessage(message + vbCrLf)
    End Sub

    Public Overrides Sub Fail(ByVal message As String)
        PushMessage(message)
    End Sub

    Private Sub PushMessage(ByVal Message As String, Optional ByVal Detail As String = "")
        Dim msg As TraceMessage = New TraceMessage(Message, Detail)

        If Not LogTrace Is Nothing Then
            If LogTrace.Visible Then
                SyncLock m_MessageQueue
                    Me.m_MessageQueue.Enqueue(msg)
                    ' A worker starts only when no worker is running. It drains
                    ' the queue and exits, and the next message starts a new worker.
                    If m_Thread Is Nothing Then
                        m_Thread = New Threading.Thread(AddressOf DeQueuerThread)
                        m_Thread.Start()
                    End If
                End SyncLock
            End If
        End If
    End Sub

    Private Sub DeQueuerThread()
        While True
            Dim msg As TraceMessage
            SyncLock m_MessageQueue
                If m_MessageQueue.Count = 0 Then
                    ' Clearing m_Thread while still holding the lock means a message enqueued
                    ' after this check sees no worker and starts one, so nothing is left stranded
                    ' in the queue.
                    m_Thread = Nothing
                    Exit Sub
                End If
                msg = DirectCast(m_MessageQueue.Dequeue(), TraceMessage)
            End SyncLock

            If Not LogTrace Is Nothing Then
                LogTrace.Text += msg.Message
                LogTrace.Refresh()
            End If

            Threading.Thread.Sleep(50)
        End While
    End Sub

    Public Sub New()
        Me.m_MessageQueue = New Queue()
    End Sub

End Class
