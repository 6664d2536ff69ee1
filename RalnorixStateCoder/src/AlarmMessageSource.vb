Imports System.Threading
''' <summary>
''' A message source based on a general purpose timer with a first expiry of AlarmTimer
''' and a subsequent expiry every IntervalTimer. 
''' </summary>
Public NotInheritable Class AlarmMessageSource
    Inherits GenericMessageSourceBase


    Private m_pollingtimer As Timer
    Private m_msgready As Boolean
    Private m_disposed As Boolean

    ''' <summary>
    ''' Creates a new timer message source. Note that the message 
    ''' source is initially active on creation.
    ''' </summary>
    ''' <param name="AlarmTimer">First Alarm time. Set to infinite to disable. Zero value is not
    ''' recommended as this causes threads to poll constantly, taking up CPU time. On the other hand,
    ''' threads that need to wait for a specified time can do so immediately.</param>
    ''' <param name="IntervalTimer">Subsequent timeout time, or infinite timespan to disable.</param>
    Public Sub New(ByVal AlarmTimer As TimeSpan, ByVal IntervalTimer As TimeSpan)
        ' The timer starts at once, and its callback runs on a thread-pool thread. An infinite
        ' AlarmTimer leaves the source never ready until Change is called.
        m_pollingtimer = New Timer(AddressOf TimerHandler, Me, AlarmTimer, IntervalTimer)
    End Sub

    ''' <summary>
    ''' Creates a new timer message source specifying flags. Note that the message 
    ''' source is initially active on creation.
    ''' </summary>
    ''' <param name="AlarmTimer">First Alarm time. Set to infinite to disable. Zero value is not
    ''' recommended as this causes threads to poll constantly, taking up CPU time. On the other hand,
    ''' threads that need to wait for a specified time can do so immediately.</param>
    ''' <param name="IntervalTimer">Subsequent timeout time, or infinite timespan to disable.</param>
    ''' <param name="flags">Specified flags for this message source. Note that disposal type flags
    ''' can be added here</param>
    Public Sub New(ByVal AlarmTimer As TimeSpan, ByVal IntervalTimer As TimeSpan, ByVal flags As MessageSourceFlags)
        MyClass.New(AlarmTimer, IntervalTimer)
        SourceFlags = flags


    End Sub

    ''' <summary>
    ''' Reschedules both times. m_pollingtimer is Nothing after Dispose, so this must not be
    ''' called then.
    ''' </summary>
    Public Overloads Sub Change(ByVal AlarmTimer As TimeSpan, ByVal IntervalTimer As TimeSpan)
        m_pollingtimer.Change(AlarmTimer, IntervalTimer)
    End Sub

    Public Overrides Sub Dispose()
        ' Under the lock TimerHandler takes: a tick already running finishes first, and a later
        ' one finds m_disposed set and leaves the closed event alone.
        SyncLock Me
            m_disposed = True
            MyBase.Dispose()
            If Not m_pollingtimer Is Nothing Then
                m_pollingtimer.Dispose()
                m_pollingtimer = Nothing
            End If
        End SyncLock
    End Sub

    Private Sub TimerHandler(ByVal o As Object)
        ' The flag is set before the signal, so a waiter woken by the handle sees MessageReady
        ' as True.
        SyncLock Me
            If m_disposed Then Return
            m_msgready = True
            SetExistingWaitHandle(True)
        End SyncLock
    End Sub

    Public Overrides Function RetrieveMessage() As Object
        ' Returns whether a tick was pending, not how many. Several ticks between retrievals
        ' collapse into one True.
        Dim retval As Boolean = m_msgready
        m_msgready = False
        SetExistingWaitHandle(False)
        Return retval
    End Function

    Public Overrides ReadOnly Property MessageReady() As Boolean
        Get
            Return m_msgready
        End Get
    End Property

End Class
