Imports System.Threading

''' <summary>
''' Represents a trace log message.
''' </summary>
''' <remarks>Use ToString to display the text based version.</remarks>
Public Class DiagnosticLogEntry
    Public message As String
    Public messagetime As Date
    Public messagethread As Integer

    Public EventType As TraceEventType = CType(0, TraceEventType)
    Public messagenumber As Long = 0


    Public SourceException As Exception = Nothing
    Public ObjectData As XElement = Nothing

    ''' <summary>Index to generate unique message numbers</summary>
    Private Shared nextmessage As Long = 0

    ''' <summary>
    ''' This is typically created by DLSTraceListener.writeline.
    ''' </summary>
    ''' <param name="newmessage">Message text</param>
    ''' <remarks>
    ''' Typically, the creator of this should remove any CrLfs as these
    ''' are used as part of the log summary display.
    ''' </remarks>
    Public Sub New(newmessage As String)
        messagetime = Now
        messagethread = Thread.CurrentThread.ManagedThreadId
        message = newmessage
        messagenumber = Interlocked.Increment(nextmessage)
        ObjectData = Nothing
    End Sub

    Public Sub New(newmessage As String, ex As Exception)
        Me.New(newmessage)
        SourceException = ex
    End Sub

    Public Sub New(newmessage As String, newobjectdata As XElement)
        Me.New(newmessage)
        ObjectData = newobjectdata
    End Sub


    ''' <summary>
    ''' Represents the logged message as a single text string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result = message
        If Not SourceException Is Nothing Then
            result += " - " & SourceException.Message
            If Not SourceException.InnerException Is Nothing Then
                result += " - Inner exception: " & SourceException.InnerException.Message
            End If
        End If
        If Not ObjectData Is Nothing Then
            Return result + " - Object Data:" & vbCrLf & ObjectData.ToString
        End If
        Return result
    End Function


    Private Function SerializeException(et As Exception) As XElement
        Dim ns As XNamespace = XNamespace.Get("")
        Dim exceptionname As XName = ns.GetName("exception")
        Dim messagename As XName = ns.GetName("message")
        If SourceException Is Nothing Then
            Return Nothing
        End If

        Dim thiselement As XElement = New XElement(exceptionname)
        thiselement.Add(New XElement(messagename, et.Message))
        thiselement.Add(If(et.InnerException Is Nothing, Nothing, SerializeException(et.InnerException)))

        Return thiselement
    End Function

    ''' <summary>
    ''' Provides an XML serialization of this log entry.
    ''' </summary>
    ''' <returns>XElement containing serialization</returns>
    ''' <remarks>This is NOT a CTOR, so that this element can be 
    '''  used in larger XML constructs.</remarks>
    Private Function ToXElement() As XElement
        Dim ns As XNamespace = XNamespace.Get("")
        Dim entryname As XName = ns.GetName("diagnosticentry")
        Dim defaultdisplayname As XName = ns.GetName("defaultdisplay")
        Dim idname As XName = ns.GetName("id")
        Dim messagename As XName = ns.GetName("message")
        Dim messagetimename As XName = ns.GetName("messagetime")
        Dim messagethreadname As XName = ns.GetName("messagethread")
        Dim eventtypename As XName = ns.GetName("eventtype")
        Dim objectdataname As XName = ns.GetName("objectdata")
        Dim thiselement As XElement = New XElement(entryname)

        thiselement.Add(New XAttribute(defaultdisplayname, "message"))
        thiselement.Add(New XElement(idname, messagenumber))
        thiselement.Add(New XElement(messagename, message))
        thiselement.Add(New XElement(messagetimename, messagetime))
        thiselement.Add(New XElement(messagethreadname, messagethread))
        thiselement.Add(New XElement(eventtypename, EventType.ToString))
        thiselement.Add(If(ObjectData Is Nothing, Nothing, New XElement(objectdataname, ObjectData)))

        thiselement.Add(SerializeException(SourceException))

        Return thiselement
    End Function

    ''' <summary>
    ''' Returns a XDocument containing a wrapper element and an
    ''' entry for each diagnostic log record between starttime
    ''' and endtime inclusive from a log.
    ''' </summary>
    ''' <param name="starttime">Beginning of time range to pull</param>
    ''' <param name="endtime">End of time range to pull</param>
    ''' <param name="log">Log from which to pull</param>
    Public Shared Function PullLogData(starttime As DateTime, endtime As DateTime, log As List(Of DiagnosticLogEntry)) As XDocument

        Dim ns As XNamespace = XNamespace.Get("")
        Dim diagnosticlogname As XName = ns.GetName("diagnosticlog")

        Dim result As New XDocument(New XDeclaration("1.0", "UTF-8", Nothing))
        Dim logwrapper As New XElement(diagnosticlogname)
        logwrapper.Add(From rec As DiagnosticLogEntry In log _
            Where (rec.messagetime >= starttime AndAlso rec.messagetime <= endtime) _
            Select rec.ToXElement)

        result.Add(logwrapper)
        Return result

    End Function

    ''' <summary>
    '''  Returns a simple text listing of the log elements between
    '''  starttime and endtime inclusive of log
    ''' </summary>
    ''' <param name="starttime">Beginning of time range</param>
    ''' <param name="endtime">End of time range</param>
    ''' <param name="log">Log instance</param>
    ''' <returns>Text version of log data</returns>
    Public Shared Function PullTextLogData(starttime As DateTime, endtime As DateTime, log As List(Of DiagnosticLogEntry)) As String
        Dim result As New Text.StringBuilder

        For Each rec As DiagnosticLogEntry In log
            If Not rec.messagetime < starttime AndAlso Not rec.messagetime > endtime Then
                result.Append(rec.ToString)
                result.Append(vbCrLf)
            End If
        Next

        Return result.ToString

    End Function

    ''' <summary>
    ''' Convert a TraceLevel to a TraceEventType.
    ''' </summary>
    ''' <param name="SeverityLevel">Trace level to convert</param>
    ''' <returns>The closest TraceEventType. 0 if this is not possible.</returns>
    Public Shared Function SeverityLevelToTraceEventType(SeverityLevel As TraceLevel) As System.Diagnostics.TraceEventType
        Select Case SeverityLevel
            Case TraceLevel.Off
                Return 0
            Case TraceLevel.Info
                Return TraceEventType.Information
            Case TraceLevel.Warning
                Return TraceEventType.Warning
            Case TraceLevel.Verbose
                Return TraceEventType.Verbose
            Case TraceLevel.Error
                Return TraceEventType.Error
            Case Else
                Return Nothing
        End Select
    End Function
End Class
