Imports System.Diagnostics
''' <summary>
''' A trace listener which keeps a limited number of trace events in a queue.
''' </summary>
''' <remarks>Use LogData to get the Queue as a List(of DiagnosticLogEntry).</remarks>
Public Class DLSTraceListener
    Inherits TraceListener

    Const NumberOfLogEntriesToRetain As Integer = 2048
    Public Logentries As New Generic.Queue(Of DiagnosticLogEntry)

    ''' <summary>
    ''' Return the current Trace data
    ''' </summary>
    ''' <returns>Returns the completes Trace log</returns>
    ''' <remarks>This is thread safe since a new list of Trace data is generated.</remarks>
    Public ReadOnly Property Logdata() As Generic.List(Of DiagnosticLogEntry)
        Get
            Logdata = New Generic.List(Of DiagnosticLogEntry)
            Logdata.AddRange(Logentries)
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance
    ''' </summary>
    ''' <remarks>This creates a listener appropriate for this thread</remarks>
    Public Sub New()
        MyBase.New(System.Threading.Thread.CurrentThread.ManagedThreadId.ToString)
    End Sub

    ''' <summary>
    ''' Initializes a new instance
    ''' </summary>
    ''' <param name="sourcename">Source name</param>
    ''' <remarks>This matches to the SourceName in the 
    ''' supplied TraceSource.</remarks>
    Public Sub New(ByVal sourcename As String)
        MyBase.New(sourcename)
    End Sub

    ''' <summary>
    ''' Writes trace information, a message to the listener.
    ''' </summary>
    ''' <param name="message">A string to write.</param>
    Public Overrides Sub Write(ByVal message As String)
        Dim newEntry As New DiagnosticLogEntry(message)
        Logentries.Enqueue(newEntry)
        Do While Logentries.Count > NumberOfLogEntriesToRetain
            Logentries.Dequeue()
        Loop
    End Sub


    ''' <summary>
    ''' Writes trace information, a message, and a newline terminator 
    ''' to the listener. 
    ''' </summary>
    ''' <param name="message">A string to write.</param>
    Public Overrides Sub WriteLine(ByVal message As String)
        Dim newEntry As New DiagnosticLogEntry(message)
        Logentries.Enqueue(newEntry)
        Do While Logentries.Count > NumberOfLogEntriesToRetain
            Logentries.Dequeue()
        Loop
    End Sub

    ''' <summary>
    ''' Handles a trace information object.
    ''' </summary>
    ''' <param name="o">An object to write.</param>
    Public Overrides Sub Write(ByVal o As Object)
        If TypeOf (o) Is DiagnosticLogEntry Then
            Logentries.Enqueue(DirectCast(o, DiagnosticLogEntry))
            Do While Logentries.Count > NumberOfLogEntriesToRetain
                Logentries.Dequeue()
            Loop
        Else
            MyBase.Write(o)
        End If
    End Sub

    ''' <summary>
    '''  Handles a trace.
    ''' </summary>
    ''' <param name="eventCache">TraceEventCache which include the Stack Trace if requested.</param>
    ''' <param name="source">Name of the TraceSource.</param>
    ''' <param name="eventType">One of the TraceEventType values specifying the type of event.</param>
    ''' <param name="id">A number that identifies this particular trace.</param>
    ''' <param name="data">An object containing the trace data.</param>
    Public Overrides Sub TraceData(ByVal eventCache As Diagnostics.TraceEventCache, ByVal source As String, ByVal eventType As Diagnostics.TraceEventType, ByVal id As Integer, ByVal data As Object)
        If TypeOf (data) Is DiagnosticLogEntry Then
            Dim newEntry As DiagnosticLogEntry = DirectCast(data, DiagnosticLogEntry)
            newEntry.EventType = eventType
            Logentries.Enqueue(newEntry)
            Do While Logentries.Count > NumberOfLogEntriesToRetain
                Logentries.Dequeue()
            Loop
        Else
            MyBase.TraceData(eventCache, source, eventType, id, data)
        End If
    End Sub

    ''' <summary>
    ''' Appends a set of diagnostic log entries to a tracesource
    ''' </summary>
    ''' <param name="ts">TraceSource to which to append</param>
    ''' <param name="log">The log entries to append</param>
    ''' <remarks>Any DLSTraceListener instances in ts.Listeners will
    ''' use the log data directly. Otherwise this simply calls Writeline for each log
    ''' entry.</remarks>
    Public Shared Sub AppendToTraceLogs(ts As TraceSource, log As Generic.List(Of DiagnosticLogEntry))
        For Each tl As TraceListener In ts.Listeners
            If TypeOf tl Is DLSTraceListener Then
                For Each de As DiagnosticLogEntry In log
                    tl.Write(de)
                Next
            Else
                For Each de As DiagnosticLogEntry In log
                    tl.WriteLine(de.ToString)
                Next
            End If
        Next
    End Sub



End Class
