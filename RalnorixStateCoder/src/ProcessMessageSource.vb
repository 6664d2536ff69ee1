''' <summary>
''' ProcessMessageSource is typically created by using the fors of the constructor that specify an
''' executable file. This executable file is run immediately and when it terminates it signals message ready.
''' Note that this message source is exceptionally handy for testing code that needs a deterministic or non-deterministc change in state.
''' </summary>
Public NotInheritable Class ProcessMessageSource
    Inherits GenericMessageSourceBase

    Private pr As Diagnostics.Process

    Private description As String

    Private exited As Boolean
    Private retrieved As Boolean

    Private attached As Boolean

    ''' <summary>
    ''' Use the overloaded form that specifies an executable file if you rather want creation by executing a named executable
    ''' </summary>
    Public Sub New(ByVal processid As Integer)

        ' Attaches to an already running process instead of starting one.
        SourceFlags = MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose

        Try
            ' An unknown id (ArgumentException) becomes StateException "InvalidProcessId".
            ' Other exceptions are rethrown.
            pr = Diagnostics.Process.GetProcessById(processid)
        Catch ex As ArgumentException
            Throw New StateException("InvalidProcessId")
        Catch ex As Exception
            Throw ex
        Finally

        End Try

        ' If the process is already gone, no handler is attached. attached stays False and description
        ' stays Nothing, and MessageReadySignal later finds MessageReady True.
        If pr.HasExited Then
            exited = True
            SetExistingWaitHandle(True)
            Return
        End If

        attached = False
        exited = False
        retrieved = False

        AddHandler pr.Exited, AddressOf ProcessDone
        ' attached tells Dispose to unhook the handler and dispose pr.
        attached = True
        ' Exited is raised only when EnableRaisingEvents is True, and at once if the process
        ' has exited since the check above, so the handler is attached first.
        pr.EnableRaisingEvents = True

        Try
            ' The description is captured now, because Process.ToString can throw
            ' InvalidOperationException once the process has gone. If it has exited, even
            ' before Exited has fired, an empty string is kept.
            description = pr.ToString()
        Catch ae As InvalidOperationException

            If pr.HasExited Then
                '' Process has aleady exited before it managed to return this.
                description = ""
            Else
                Throw ae
            End If

        Catch ex As Exception
            Throw ex
        End Try


    End Sub


    Public Sub New(ByVal processfilename As String, ByVal processcmdline As String)

        SourceFlags = MessageSourceFlags.OneShot Or MessageSourceFlags.AutoDispose

        attached = False
        exited = False
        retrieved = False

        Try
            ' Starts the executable immediately. Start failures propagate to the caller
            ' unchanged.
            pr = Diagnostics.Process.Start(processfilename, processcmdline)
        Catch ex As System.ComponentModel.Win32Exception
            Throw ex

        Catch ex As ArgumentException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally

        End Try

        If pr.HasExited Then
            exited = True
            SetExistingWaitHandle(True)
            Return
        End If

        AddHandler pr.Exited, AddressOf ProcessDone
        attached = True
        pr.EnableRaisingEvents = True

        Try
            description = pr.ToString()
        Catch ae As InvalidOperationException
            If pr.HasExited Then
                '' Process has aleady exited before it managed to return this.
                description = ""
            Else
                Throw ae
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub New(ByVal processfilename As String)
        Me.New(processfilename, "")
    End Sub

    Private Sub ProcessDone(ByVal o As Object, ByVal ar As System.EventArgs)
        ' Runs on the thread that raises Process.Exited, not on the thread that constructed
        ' this source, and under the lock of the process o, which Dispose takes too. Once
        ' Dispose has run, attached is False and nothing is left to signal.
        SyncLock o
            If Not attached Then Return
            exited = True
            RemoveHandler pr.Exited, AddressOf ProcessDone
            ' After this, Dispose no longer disposes pr, because attached is False.
            attached = False
            SetExistingWaitHandle(True)
        End SyncLock
    End Sub

    Public Overrides Sub Dispose()
        ' Takes the lock ProcessDone runs under, so the event is not closed nor pr cleared while
        ' it runs. pr is Nothing only after an earlier Dispose.
        SyncLock If(CObj(pr), Me)
            MyBase.Dispose()
            If attached Then
                RemoveHandler pr.Exited, AddressOf ProcessDone
                pr.Dispose()
                pr = Nothing
                attached = False
            End If
        End SyncLock
    End Sub

    Public Overrides ReadOnly Property MessageReady() As Boolean
        Get
            ' retrieved makes the source one-shot: once retrieved, MessageReady stays False
            ' even though the process has exited.
            If retrieved = True Then
                Return False
            Else
                Return exited
            End If
        End Get
    End Property

    Public Overrides Function RetrieveMessage() As Object
        ' Returns the Process object, which is Nothing once Dispose has run while attached.
        retrieved = True
        Return pr
    End Function

    ''' <summary>
    ''' The displayed value 
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        ' Nothing when the process had already exited during construction.
        Return description
    End Function

End Class
