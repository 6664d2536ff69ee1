Imports System.Diagnostics
Imports System.Threading
Imports System.Text
Imports System.Collections

''' <summary>
''' Manages the threads on which managed state machines run.
''' </summary>
''' <remarks>
''' </remarks>
Public NotInheritable Class StateManager

#Region "Thread pooling related members"

    ''' <summary>
    ''' Detects whether the process is the ASP.NET worker process
    ''' </summary>
    ''' <remarks></remarks>
    Private Class AspSynchronizer

        Public UseNewAppDomain As Boolean

        Public Sub New()
            Dim sAsp As String = Process.GetCurrentProcess().MainModule.ModuleName
            ' The main module name is matched without regard to case. When it matches, pool
            ' threads receive True as their second constructor argument; exclusive threads always
            ' do.
            If LCase(sAsp) = "aspnet_wp.exe" Then
                UseNewAppDomain = True
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Existing threads managed by the state manager
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared mThreadPool As ArrayList = ArrayList.Synchronized(New ArrayList)
    Private Shared mNewThreads As ArrayList = ArrayList.Synchronized(New ArrayList)

    Private Shared mMaxThreadPoolSize As Integer = 4
    Private Shared mMaxActiveMachinesPerThread As Integer = 8

    Private Shared AspMode As New AspSynchronizer
    ''' <summary>
    ''' Don't lock SyncRoot during arbitrary callbacks or anything that could block like I/O, handle creation or any callbacks.
    ''' Its just used to synchronize state machine changes amongst threads and should 
    ''' be released as soon as possible to avoid unreasonable contention.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared SyncRoot As New StringBuilder("Main synchronization root")

    ''' <summary>
    ''' The tracer can be set in application.exe.config with
    '''  &lt;system.diagnostics&gt;
    ''' &lt;switches&gt;
    ''' &lt;add name="StateManagerSwitch" value="2"/&gt;
    ''' &lt;/switches&gt;
    ''' &lt;/system.diagnostics&gt;
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared ttrace As New TraceSwitch("StateManagerSwitch", "StateCoder internal state manager")

    Private Shared mNewThreadState As ApartmentState = ApartmentState.MTA

    Public Shared Property MaxThreadPoolSize() As Integer
        Get
            Return mMaxThreadPoolSize
        End Get
        Set(ByVal value As Integer)
            ' Accepts values from 1 through 200.
            If value < 1 Or value > 200 Then
                Throw New ArgumentOutOfRangeException("Value", value, StateException.GetResourceString("IllegalParameterValue"))
            End If
            mMaxThreadPoolSize = value
        End Set
    End Property

    Public Shared Property MachinesPerThreadThreshold() As Integer
        Get
            Return mMaxActiveMachinesPerThread
        End Get
        Set(ByVal value As Integer)
            If value < 1 Then
                Throw New ArgumentOutOfRangeException("Value", value, StateException.GetResourceString("IllegalParameterValue"))
            End If
            mMaxActiveMachinesPerThread = value
        End Set
    End Property

    Public Shared Property NewThreadState() As ApartmentState
        Get
            Return mNewThreadState
        End Get
        Set(ByVal value As ApartmentState)
            ' Only MTA and STA are accepted.
            If value <> ApartmentState.MTA AndAlso value <> ApartmentState.STA Then
                Throw New ArgumentOutOfRangeException("Value", value, StateException.GetResourceString("IllegalParameterValue"))
            End If
            mNewThreadState = value
        End Set
    End Property

    ''' <summary>
    ''' Examines the thread list to find the most suitable thread, or Nothing
    '''  when a new thread should be created.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function FindThreadToUse() As SMThread
        Dim thrd As SMThread = Nothing
        ' With an empty pool this stays Nothing, so the caller creates the first pool thread.
        Dim bestthread As SMThread = Nothing

        ' The thread with the lowest GroupCount is chosen, and on a tie the earlier thread wins.
        ' Threads reporting Integer.MaxValue are not counted in threadcount.
        Dim bestcount As Integer = Integer.MaxValue
        Dim groupcount As Integer
        Dim threadcount As Integer

        If ttrace.Level = TraceLevel.Verbose Then
            Trace.WriteLine("FindThreadToUse:")
            Trace.Indent()
        End If

        SyncLock mThreadPool.SyncRoot
            For Each thrd In mThreadPool
                groupcount = thrd.GroupCount
                If groupcount < Integer.MaxValue Then
                    threadcount += 1
                End If
                If groupcount < bestcount Then
                    bestthread = thrd
                    bestcount = groupcount
                End If
            Next
        End SyncLock

        If ttrace.Level = TraceLevel.Verbose Then
            Trace.Unindent()
            Trace.WriteLine("FindThreadToUse: Chose thread at index " & mThreadPool.IndexOf(bestthread), "StateManager")
        End If

        ' The retry repeats until no more than mMaxThreadPoolSize threads report a GroupCount below
        ' Integer.MaxValue.
        If threadcount > mMaxThreadPoolSize Then
            'Already have the maximum number of active threads
            If ttrace.Level = TraceLevel.Verbose Then
                Trace.WriteLine("FindThreadToUse: Max threads exceeded, marked one for deletion and trying again", "StateManager")
            End If

            bestthread.Drain(True)
            Return FindThreadToUse() 'Try again to find a thread
        End If

        If groupcount = 0 Then
            'Here we are saving time and resources by filling up threads before creating new ones
            Return bestthread
        End If

        ' A new thread is requested only while fewer than the maximum are counted and even the
        ' best GroupCount exceeds the threshold. With the defaults of 4 and 8, three counted threads
        ' whose lowest GroupCount is 9 return Nothing and a new thread is made. Four such threads
        ' return the best existing one.
        If threadcount < mMaxThreadPoolSize Then
            If bestcount > mMaxActiveMachinesPerThread Then
                If ttrace.Level = TraceLevel.Verbose Then
                    Trace.WriteLine("FindThreadToUse: Requesting new thread", "StateManager")
                End If
                Return Nothing
            End If
        End If

        Return bestthread
    End Function

#End Region

    ''' <summary>
    ''' The newly registered state machine is linked to a thread: a shared pooled
    '''  thread, or with CreateInNewThread an exclusive new thread.
    ''' </summary>
    ''' <param name="machine"></param>
    ''' <remarks></remarks>
    Public Shared Sub RegisterNewStateMachine(ByVal machine As StateMachine, ByVal flags As StateMachineFlags)
        Dim thr As SMThread

        If ttrace.Level = TraceLevel.Verbose Then
            Trace.WriteLine("Registering new state machine: " & machine.ToString, "StateManager")
            DumpThreads()
        End If

        ' CreateInNewThread gives the machine a thread of its own. That thread is kept in
        ' mNewThreads, outside the pool count.
        If (flags And StateMachineFlags.CreateInNewThread) <> 0 Then
            thr = New SMThread(True, True)
            thr.AddStateMachine(machine)
            SyncLock mNewThreads.SyncRoot
                mNewThreads.Add(thr)
            End SyncLock
        Else
            ' Choosing a thread and adding the machine happen under SyncRoot. A new pool thread is
            ' created after the lock is released.
            SyncLock SyncRoot
            thr = FindThreadToUse() 'Find the best thread to put this on
            If thr IsNot Nothing Then
                thr.AddStateMachine(machine)
            End If
            End SyncLock
            If thr Is Nothing Then
                thr = New SMThread(False, AspMode.UseNewAppDomain)
                mThreadPool.Add(thr)
                thr.AddStateMachine(machine)
            End If
        End If

        'thr should not be nothing here
        If ttrace.Level = TraceLevel.Verbose Then
            Trace.WriteLine("Registered new state machine: " & machine.ToString, "StateManager")
            DumpThreads()
        End If
    End Sub

    Private Shared Sub EmptyThreadPool()
        Dim thr As SMThread

        SyncLock mThreadPool.SyncRoot
            ' Every pool and exclusive thread is marked with False, whereas FindThreadToUse passes
            ' True.
            For Each thr In mThreadPool
                'Mark all for deletion
                thr.Drain(False)
            Next
        End SyncLock

        SyncLock mNewThreads.SyncRoot
            For Each thr In mNewThreads
                'Mark all for deletion
                thr.Drain(False)
            Next
        End SyncLock

    End Sub

    Friend Shared Sub RemoveThread(ByVal thrd As SMThread)
        ' Works for both kinds of thread, and the pool is checked first.
        If mThreadPool.Contains(thrd) Then
            mThreadPool.Remove(thrd)
        ElseIf mNewThreads.Contains(thrd) Then
            mNewThreads.Remove(thrd)
        End If
    End Sub

    ''' <summary>
    ''' True while a thread still holds the state machine.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Function IsStateMachineRegistered(ByVal machine As StateMachine) As Boolean
        If FindThread(machine) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Finds the thread that holds the state machine, if any.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function FindThread(ByVal machine As StateMachine) As SMThread
        Dim thrd As SMThread
        Dim found As SMThread

        ' Pool threads are searched before exclusive ones. The result is Nothing when no thread
        ' holds the machine.
        SyncLock mThreadPool.SyncRoot
            For Each thrd In mThreadPool
                If thrd.ContainsStateMachine(machine) Then
                    found = thrd
                    Exit For
                End If
            Next
        End SyncLock

        If found IsNot Nothing Then
            Return found
        End If

        SyncLock mNewThreads.SyncRoot
            For Each thrd In mNewThreads
                If thrd.ContainsStateMachine(machine) Then
                    found = thrd
                    Exit For
                End If
            Next
        End SyncLock

        Return found
    End Function

    Public Shared Sub AbortStateMachine(ByVal machine As StateMachine)
        Dim thrd As SMThread = FindThread(machine)
        ' A machine that is not registered is left alone.
        If Not thrd Is Nothing Then
            thrd.RemoveStateMachine(machine)
        End If
    End Sub

#Region "Trace related methods"
    Private Shared Sub DumpThreads()
        Dim sb As New StringBuilder
        sb.Append("Shared threads:")
        sb.Append(vbCrLf)
        Dim mt As SMThread
        ' Both lists are enumerated under their locks, as threads are added and removed meanwhile.
        SyncLock mThreadPool.SyncRoot
            For Each mt In mThreadPool
                sb.Append("  Index: " & mThreadPool.IndexOf(mt))
                sb.Append(vbCrLf)
                sb.Append(mt.GetThreadInfo())
                sb.Append(vbCrLf)
            Next
        End SyncLock

        sb.Append("Exclusive threads:")
        sb.Append(vbCrLf)
        SyncLock mNewThreads.SyncRoot
            For Each mt In mNewThreads
                sb.Append("Index: " & mNewThreads.IndexOf(mt))
                sb.Append(vbCrLf)
                sb.Append(mt.GetThreadInfo())
                sb.Append(vbCrLf)
            Next
        End SyncLock

        Trace.WriteLine(sb.ToString(), "StateManager")
    End Sub
#End Region

    ''' <summary>
    ''' The class has only shared members, so no instances are made.
    ''' </summary>
    Private Sub New()
    End Sub

End Class
