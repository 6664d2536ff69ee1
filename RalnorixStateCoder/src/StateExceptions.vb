Imports System.Resources

''' <summary>
''' The message given to the constructors is a resource key; Message translates it when read.
''' </summary>
<Serializable()> Public Class StateException
    Inherits ApplicationException

    Private Shared resManager As ResourceManager

    Private Shared Sub InitResManager()
        ' Created on first use and shared by every StateException instance.
        If resManager Is Nothing Then
            ' Looks up the resource set "Ralnorix.StateCoder.Strings" in this library's
            ' assembly.
            resManager = New ResourceManager("Ralnorix.StateCoder.Strings", System.Reflection.Assembly.GetExecutingAssembly)
        End If
    End Sub

    'This routine is used to translate a resource string into an error message.
    'If the resource is not present, the original string is returned.
    Public Shared Function GetResourceString(ByVal message As String) As String
        InitResManager()

        Dim retval As String = ""

        ' A missing resource file throws and is ignored, and a missing key gives Nothing. Both
        ' fall back to the key, since Nothing compares equal to "".
        Try
            retval = resManager.GetString(message)
        Catch
        End Try

        If retval = "" Then
            retval = message
        End If

        Return retval
    End Function

    Public Overrides ReadOnly Property Message() As String
        Get
            ' For example StateException("InvalidState") shows the text stored under
            ' "InvalidState", or "InvalidState" itself if there is none.
            Return GetResourceString(MyBase.Message)
        End Get
    End Property

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal InnerException As Exception)
        MyBase.New(message, InnerException)
    End Sub
End Class

'StateAbortException is thrown in a state machine by one of the
'abort functions in the state machine.
<Serializable()> Public Class StateAbortException
    Inherits StateException

    Public Sub New()
        MyBase.New("StateMachineAbort")
    End Sub

    Public Sub New(ByVal InnerException As Exception)
        MyBase.New("StateMachineAbort", InnerException)
    End Sub

End Class


'This is thrown internally as StateMachines are loaded. Should never be seen.
<Serializable()> Public Class StateInvalidException
    Inherits StateException
    Private mStateName As String

    Public Sub New(ByVal StateName As String)
        ' Key passed to the base for translation; the state name is added only by Message.
        MyBase.New("InvalidState")
        mStateName = StateName
    End Sub

    Public ReadOnly Property StateName() As String
        Get
            Return mStateName
        End Get
    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            ' Gives the translated text, a colon and the state name, e.g. "InvalidState:
            ' MyStates.Idle" when no resource exists.
            Return MyBase.Message & ": " & mStateName
        End Get
    End Property
End Class


'StateTimeoutException is thrown when a MessageSource times out. It can be caught in 
'exception states.
<Serializable()> Public Class StateTimeoutException
    Inherits StateException
    ''' <summary>
    ''' Records which source timed out, so an exception state that catches this can tell.
    ''' </summary>
    Private mSource As IMessageSource

    Public ReadOnly Property MessageSource() As IMessageSource
        Get
            Return mSource
        End Get
    End Property

    Public Sub New(ByVal Source As IMessageSource)
        MyBase.New("MessageSourceTimeout")
        mSource = Source
    End Sub

    Public Sub New(ByVal InnerException As Exception, ByVal Source As IMessageSource)
        MyBase.New("MessageSourceTimeout", InnerException)
        mSource = Source
    End Sub
End Class
