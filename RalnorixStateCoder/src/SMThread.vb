Imports System
Imports System.Threading
Imports System.Text

''' <summary>
''' Runs one background thread that polls and waits on the message sources of every machine in
''' its group. Every call into a machine goes through mSyncRoot.
''' </summary>
Friend Class SMThread
    Private Shared ThreadCounter As Integer

    Private MyThread As Thread      'thread associated with the group
    Private mSynchronous As Boolean 'all send messages synchornous
    Private mShuttingDown As Boolean 'shutdown is in progress
    ''' <summary>
    ''' The StringBuilder serves only as a lock object. SendMessage and SendException are always
    ''' called while holding it.
    ''' </summary>
    Private mSyncRoot As New StringBuilder("Synchronizes state calls") 'synchronizes calls into the state machines
    Private tAlarm As AlarmMessageSource
    Private bOneShot As Boolean
    Private isWaiting As Boolean
    Private MyMachines As ArrayList
    Private MyKillMachines As ArrayList

    'the function that processes messages
    Private Sub ProcessMessages()

        Dim SM As IStateMachine
        Dim Src As IMessageSource
        Dim i As Integer

        Dim MsgReady As Boolean

        Do

            'Process any machines that were removed from the group
            'but are not in an end state.
            ProcessKillMachines()

            i = 0

            If MyMachines.Count = 0 Then
                If bOneShot Then
                    'no machines left - release this thread
                    SyncLock StateManager.SyncRoot
                        ' Checked again under the manager's lock, because a machine may have
                        ' been added between the first check and taking the lock.
                        If MyMachines.Count = 0 Then
                            StateManager.RemoveThread(Me)
                            Return
                        End If
                    End SyncLock
                Else
                    ' A group drained while this thread was busy ends here instead of sleeping.
                    If mShuttingDown Then Exit Do
                    'sleep until a machine is added
                    Try
                        isWaiting = True
                        ' Woken only by Interrupt from AddStateMachine, RemoveStateMachine or
                        ' Drain. isWaiting limits those interrupts to this sleep and the
                        ' WaitAny below.
                        Thread.Sleep(Timeout.Infinite)
                    Catch ex As ThreadInterruptedException
                        isWaiting = False
                        ' Exit Do leads to RemoveThread after the loop. Otherwise the thread
                        ' assumes an interrupt means a machine was added.
                        If MyMachines.Count = 0 And mShuttingDown Then
                            Exit Do
                        End If
                    Finally
                        isWaiting = False
                    End Try
                End If
            End If

            MsgReady = False

            ' Tested first: the list may be empty here, e.g. after an interrupt or a removal.
            Do While i < MyMachines.Count

                SM = CType(MyMachines.Item(i), StateMachine)

                If SM.InEndState OrElse SM.ActiveMessageSources Is Nothing Then
                    ' RemoveStateMachine takes the machine out of MyMachines, so stepping i
                    ' back makes the i += 1 below land on the machine that moved into this
                    ' slot.
                    RemoveStateMachine(SM)         'no sources active -> done for sure
                    i -= 1
                Else

                    'loop through messsage sources for the current state
                    Dim t As Integer
                    For t = 0 To SM.ActiveMessageSources.Length - 1
                        Src = SM.ActiveMessageSources(t)
                        Try
                            If Src.MessageReady Then

                                MsgReady = True

                                'if this is a single shot message source
                                'then remove it.

                                If (Src.Flags And MessageSourceFlags.OneShot) <> 0 Then

                                    'One shots  are removed before sending the message.
                                    With SM
                                        If SM.ActiveMessageSources.Length = 1 Then
                                            SM.ActiveMessageSources = Nothing
                                        Else
                                            ' Shifts the later sources left by one and drops the
                                            ' last slot, e.g. removing index 1 of A,B,C gives
                                            ' A,C.
                                            If t < UBound(.ActiveMessageSources) Then
                                                Dim j As Integer
                                                For j = t + 1 To UBound(.ActiveMessageSources)
                                                    .ActiveMessageSources(j - 1) = .ActiveMessageSources(j)
                                                Next
                                            End If
                                            ReDim Preserve .ActiveMessageSources(UBound(.ActiveMessageSources) - 1)
                                            t -= 1
                                        End If
                                    End With
                                End If

                                SyncLock mSyncRoot
                                    Try
                                        ' RetrieveMessage runs inside the lock too. A failure
                                        ' in it or in SendMessage is passed to the machine as
                                        ' an exception instead of ending the thread.
                                        SM.SendMessage(Src.RetrieveMessage, Src)
                                    Catch ex As Exception
                                        Try
                                            SM.SendException(ex)
                                        Catch ex1 As Exception
                                        End Try
                                    End Try
                                    If SM.ActiveMessageSources Is Nothing Then
                                        Try
                                            If Not SM.InEndState Then
                                                SM.SendException(New StateException("InvalidMessageSource"))
                                            End If
                                        Catch
                                        End Try
                                    End If
                                End SyncLock

                                ' A one-shot AutoDispose source is disposed once its message has
                                ' been read. It must implement IDisposable; a failed cast or
                                ' Dispose is ignored.
                                If (Src.Flags And (MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose)) = (MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose) Then
                                    Try
                                        CType(Src, IDisposable).Dispose()
                                    Catch
                                    End Try
                                End If

                                ' Only one ready source is handled per machine per pass,
                                ' because the handler may have replaced ActiveMessageSources
                                ' and t would no longer match it.
                                Exit For
                            Else
                                'this message is not ready. See if it should time out
                                If Src.WaitExpiration > DateTime.MinValue Then
                                    If Src.WaitExpiration < Now Then
                                        Try
                                            SM.SendException(New StateTimeoutException(Src))
                                        Catch
                                        End Try
                                    End If
                                End If
                            End If
                        Catch
                            'the message source could be bad or throw an exception
                            'we won't do anymore with it this time around.
                        End Try
                    Next
                End If

                i += 1
            Loop

            ' Aborts machines removed during this pass before the thread blocks.
            ProcessKillMachines()

            ' After any message was handled the loop polls again at once and does not wait, so
            ' ready sources are drained first.
            If Not MsgReady Then
                'since no messages were processed, we create an array of
                'Wait objects for the message sources
                If MyMachines.Count > 0 Then

                    Dim WaitHandles() As WaitHandle
                    Dim Signal As WaitHandle

                    Dim WaitList As New ArrayList
                    Dim NextWait As DateTime = DateTime.MaxValue

                    ' For Each over the synchronized wrapper is not thread-safe, so other
                    ' threads are held off while the wait list is built.
                    SyncLock MyMachines.SyncRoot
                        Try
                            For Each SM In MyMachines
                                If SM.ActiveMessageSources IsNot Nothing Then
                                    For Each Src In SM.ActiveMessageSources
                                        If Src Is Nothing Then Continue For
                                        'Does the src still have an available wait handle
                                        Try
                                            Signal = Src.MessageReadySignal
                                            If Signal Is Nothing Then
                                                ' A source with no usable signal cannot be waited
                                                ' on. Its machine is removed, and the scan stops
                                                ' with a partial wait list.
                                                Throw New StateAbortException
                                            End If
                                        Catch
                                            Throw New StateAbortException
                                        End Try
                                        'If duplicate don't add again
                                        If Not WaitList.Contains(Signal) Then
                                            WaitList.Add(Signal)
                                        End If
                                        'Is there a wait expiration?
                                        If Src.WaitExpiration > DateTime.MinValue AndAlso _
                                            Src.WaitExpiration < NextWait Then
                                            NextWait = Src.WaitExpiration
                                        End If
                                    Next
                                End If
                            Next

                            If NextWait < DateTime.MaxValue Then
                                If tAlarm Is Nothing Then
                                    ' One alarm fires once at the earliest expiration, e.g.
                                    ' expirations in 2s and 5s give a 2s alarm. It is reused
                                    ' on later passes, cleared first so a past tick does not
                                    ' keep its signal set.
                                    tAlarm = New AlarmMessageSource(NextWait.Subtract(Now), TimeSpan.Zero)
                                Else
                                    tAlarm.RetrieveMessage()
                                    tAlarm.Change(NextWait.Subtract(Now), TimeSpan.Zero)
                                End If
                                WaitList.Add(tAlarm.MessageReadySignal)
                            End If
                        Catch exAbort As StateAbortException
                            'a message source is no longer usable - remove its machine
                            If SM IsNot Nothing Then
                                RemoveStateMachine(SM)
                            End If
                        Catch exOther As Exception
                        End Try
                    End SyncLock

                    ' With an empty wait list the loop runs again without blocking.
                    If WaitList.Count > 0 Then
                        Try

                            ' WaitAny accepts at most 64 handles, so the group's distinct
                            ' signals plus the alarm must stay within that.
                            ReDim WaitHandles(WaitList.Count - 1)

                            For i = 0 To WaitList.Count - 1
                                WaitHandles(i) = CType(WaitList.Item(i), WaitHandle)
                            Next

                            isWaiting = True
                            ' Which handle fired is not used. The next pass polls every
                            ' source.
                            WaitHandle.WaitAny(WaitHandles)

                        Catch ex As ThreadInterruptedException
                        Finally
                            isWaiting = False
                        End Try
                    End If
                End If

            End If

        Loop

        'This thread is done, so release it.
        StateManager.RemoveThread(Me)

    End Sub

    'This processes machines that have been
    'drained or sources and need to be aborted
    Private Sub ProcessKillMachines()
        ' Each machine removed before reaching its end state gets one StateAbortException, in
        ' the order removed, under the same lock as messages.
        While MyKillMachines.Count > 0
            Dim SM As IStateMachine = CType(MyKillMachines.Item(0), IStateMachine)
            SyncLock mSyncRoot
                Try
                    SM.SendException(New StateAbortException)      'unblock anyone nice enough to check
                Catch
                End Try
            End SyncLock
            MyKillMachines.RemoveAt(0)
        End While
    End Sub

    Friend ReadOnly Property SingleThreaded() As Boolean
        Get
            Return mSynchronous
        End Get
    End Property
    'construct an object that processes messages from multiple state machines in a 
    'single thread. The other cases are part of this class.
    'bSynchronous specifies that all messages are to be passed synchronously
    Friend Sub New(ByVal bSync As Boolean, ByVal bOneShot As Boolean)
        Me.bOneShot = bOneShot
        ' Machines are added and removed from other threads while this thread scans them.
        MyMachines = ArrayList.Synchronized(New ArrayList)
        MyKillMachines = ArrayList.Synchronized(New ArrayList)
        MyThread = New Thread(AddressOf ProcessMessages)
        ' The apartment state can only be set before the thread starts.
        MyThread.SetApartmentState(StateManager.NewThreadState)
        MyThread.IsBackground = True
        mSynchronous = bSync        'all send messages synchronous
        ' Interlocked keeps names unique when groups are created on several threads.
        MyThread.Name = "StateCoder thread:" & Interlocked.Increment(ThreadCounter).ToString
    End Sub
    'add a state machine to the SMGroup
    Friend Sub AddStateMachine(ByVal SM As StateMachine)
        SyncLock MyMachines.SyncRoot
            'just add it and wake us up
            MyMachines.Add(SM)
            ' Interrupt is only sent while this thread is in its own wait, or has set isWaiting
            ' and is about to block, where the pending interrupt ends the wait at once.
            ' Otherwise it would stay pending and break the next blocking call inside a
            ' machine's handler.
            If isWaiting Then
                MyThread.Interrupt()
            End If
            ' The thread starts with its first machine. Spinning until it leaves Unstarted,
            ' while still holding the lock, keeps a second caller from calling Start again.
            If (CType(MyThread.ThreadState, Integer) And CType(System.Threading.ThreadState.Unstarted, Integer)) <> 0 Then
                MyThread.Start()
                While (CType(MyThread.ThreadState, Integer) And CType(System.Threading.ThreadState.Unstarted, Integer)) <> 0
                    Thread.SpinWait(1)
                End While
            End If
        End SyncLock

        If StateManager.ttrace.Level = TraceLevel.Verbose Then
            Trace.WriteLine("After AddStateMachine", "StateManager")
            Trace.WriteLine(GetThreadInfo, "StateManager")
        End If
    End Sub

    'remove a state machine from this group. This  prevents 
    'sending any more messages to the machine.
    Friend Sub RemoveStateMachine(ByVal SM As IStateMachine)
        ' Any removal from a one-shot group marks it shutting down, so GroupCount reports
        ' Int32.MaxValue from then on.
        If bOneShot Then mShuttingDown = True
        ' Machines already in their end state are dropped without an abort.
        If Not SM.InEndState Then
            MyKillMachines.Add(SM)
        End If
        MyMachines.Remove(SM)
        If isWaiting Then
            MyThread.Interrupt()
        End If

        If StateManager.ttrace.Level = TraceLevel.Verbose Then
            Trace.WriteLine("After RemoveStateMachine", "StateManager")
            Trace.WriteLine(GetThreadInfo, "StateManager")
        End If
    End Sub

    'returns the count of machines in us
    Friend ReadOnly Property GroupCount() As Integer
        Get
            ' A group that is shutting down reports the largest possible count.
            If mShuttingDown Then Return Int32.MaxValue
            Return MyMachines.Count
        End Get
    End Property
    'drain if needed
    Friend Sub Drain(ByVal lNoWait As Boolean)
        ' Only marks the shutdown. Current machines stay and the thread keeps running.
        If lNoWait Then
            mShuttingDown = True
            Exit Sub
        End If

        SyncLock MyMachines.SyncRoot
            While MyMachines.Count > 0
                ' Each call removes item 0, so the loop ends once the list is empty.
                RemoveStateMachine(CType(MyMachines.Item(0), IStateMachine))    'get everyone out of here
            End While
        End SyncLock

        mShuttingDown = True
        If isWaiting Then
            MyThread.Interrupt()
        End If
        If Not tAlarm Is Nothing Then
            tAlarm.Dispose()
        End If

    End Sub
    Friend Function ContainsStateMachine(ByVal SM As StateMachineBase) As Boolean
        ' Otherwise the default False is returned.
        If MyMachines.Contains(SM) Then Return True
    End Function
    Friend Function GetThreadInfo() As String
        ' Tracing off returns Nothing, not an empty string.
        If StateManager.ttrace.Level = TraceLevel.Off Then Return Nothing
        Dim sOutput As New StringBuilder

        sOutput.Append(String.Format("Thread state: {0}, Machines: {1}", MyThread.ThreadState, MyMachines.Count))
        sOutput.Append(vbCrLf)
        sOutput.Append("State Machines, messages: ")
        sOutput.Append(vbCrLf)

        SyncLock MyMachines.SyncRoot
            For Each SM As StateMachine In MyMachines
                sOutput.Append(SM.ToString)
                sOutput.Append(",")
                If SM.ActiveMessageSources IsNot Nothing Then
                    For Each Src As IMessageSource In SM.ActiveMessageSources
                        Try
                            If Src.MessageReady Then
                                sOutput.Append("+")
                            Else
                                sOutput.Append("-")
                            End If
                            sOutput.Append(Src.ToString)
                        Catch ex As Exception
                            sOutput.Append("Null value in ActiveMessageSources")
                            sOutput.Append(vbCrLf)
                        End Try
                    Next
                End If
                sOutput.Append(vbCrLf)
            Next
        End SyncLock

        Return sOutput.ToString
    End Function
End Class
