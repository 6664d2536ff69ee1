Imports System.Diagnostics

''' <summary>
''' Filters the TraceListener for the current thread
''' </summary>
Public Class DLSThreadFilter
    Inherits TraceFilter

    Public ThreadId As Integer

    Public Sub New()
        ThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId
    End Sub

    ''' <summary>
    ''' Filters based on the current thread. I saw threadID not ManagedTheadId, so
    ''' there may be an issue about which one is used.
    ''' </summary>
    Public Overrides Function ShouldTrace(ByVal cache As System.Diagnostics.TraceEventCache, _
         ByVal source As String, _
         ByVal eventType As System.Diagnostics.TraceEventType, _
         ByVal id As Integer, _
         ByVal formatOrMessage As String, _
         ByVal args() As Object, _
         data1 As Object, _
         ByVal data() As Object) _
     As Boolean


        If System.Threading.Thread.CurrentThread.ManagedThreadId = ThreadId Then
            Return True
        End If

    End Function


End Class
