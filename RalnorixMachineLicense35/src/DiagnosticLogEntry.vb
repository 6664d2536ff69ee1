' Records one diagnostic message with its time, thread, a sequence number from a shared counter
' and an optional exception or XML payload, and exports lists of entries in a time window as XML
' or text. The second and third constructors chain to the message-only one, so every entry draws
' its number from the same counter. ToString feeds the text export and DiagnosticEntryXML the XML
' export. SeverityLevelToTraceEventType maps a TraceLevel to the type stored in EventType.
Imports System.Xml.Linq

Public Class DiagnosticLogEntry
    ''' <summary>
    ''' Incremented atomically, so entries created on different threads still get distinct numbers;
    ''' the first entry gets 1.
    ''' </summary>
    Private Shared messagecounter As Long = 0

    Public message As String
    Public messagetime As Date
    Public messagethread As Integer
    Public EventType As System.Diagnostics.TraceEventType = Nothing
    Public messagenumber As Long = 0
    Public SourceException As Exception = Nothing
    Public ObjectData As XElement = Nothing

    Public Sub New(ByVal newmessage As String)
        messagetime = Now
        messagethread = System.Threading.Thread.CurrentThread.ManagedThreadId
        message = newmessage
        messagenumber = System.Threading.Interlocked.Increment(messagecounter)
        ObjectData = Nothing
    End Sub

    Public Sub New(ByVal newmessage As String, ByVal ex As Exception)
        Me.New(newmessage)
        SourceException = ex
    End Sub

    Public Sub New(ByVal newmessage As String, ByVal newobjectdata As XElement)
        Me.New(newmessage)
        ObjectData = newobjectdata
    End Sub

    ''' <summary>
    ''' Output is the message, then " - " and the exception message, then one level of inner
    ''' exception, then the object data on a new line.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim result As String = message
        If SourceException IsNot Nothing Then
            result = result & " - " & SourceException.Message
            If SourceException.InnerException IsNot Nothing Then
                result = result & " - Inner exception: " & SourceException.InnerException.Message
            End If
        End If
        If ObjectData IsNot Nothing Then
            Return result & " - Object Data:" & vbCrLf & ObjectData.ToString
        End If
        Return result
    End Function

    ''' <summary>
    ''' Recurses through the inner-exception chain, nesting one exception element per level;
    ''' XElement.Add ignores Nothing, so the chain simply ends.
    ''' </summary>
    Private Function SourceExceptionXML(ByVal ThisException As Exception) As XElement
        Dim nsstr As XNamespace = ""
        Dim excElement As XName = nsstr.GetName("exception")
        Dim MessageElement As XName = nsstr.GetName("message")

        If SourceException Is Nothing Then
            Return Nothing
        End If

        Dim result = New XElement(excElement)
        result.Add(New XElement(MessageElement, ThisException.Message))
        result.Add(If(ThisException.InnerException Is Nothing, Nothing, SourceExceptionXML(ThisException.InnerException)))

        Return result
    End Function

    Private Function DiagnosticEntryXML() As XElement
        Dim nsstr As XNamespace = ""
        Dim diagnosticentryElement = nsstr.GetName("diagnosticentry")
        Dim defaultdisplayAttribute = nsstr.GetName("defaultdisplay")
        Dim idElement = nsstr.GetName("id")
        Dim messageElement = nsstr.GetName("message")
        Dim messagetimeElement = nsstr.GetName("messagetime")
        Dim messagethreadElement = nsstr.GetName("messagethread")
        Dim eventtypeElement = nsstr.GetName("eventtype")
        Dim objectdataElement = nsstr.GetName("objectdata")

        Dim result = New XElement(diagnosticentryElement)
        ' Tells a viewer which child element to show by default.
        result.Add(New XAttribute(defaultdisplayAttribute, "message"))
        result.Add(New XElement(idElement, messagenumber))
        result.Add(New XElement(messageElement, message))
        result.Add(New XElement(messagetimeElement, messagetime))
        result.Add(New XElement(messagethreadElement, messagethread))
        result.Add(New XElement(eventtypeElement, EventType.ToString))
        ' Optional parts are added as Nothing when absent, which XElement.Add skips, so they are
        ' omitted rather than empty.
        result.Add(If(ObjectData Is Nothing, Nothing, New XElement(objectdataElement, ObjectData)))
        result.Add(SourceExceptionXML(SourceException))

        Return result
    End Function

    Public Shared Function PullLogData(ByVal starttime As Date,
       ByVal endtime As Date,
       ByVal log As System.Collections.Generic.List(Of DiagnosticLogEntry)) _
        As System.Xml.Linq.XDocument
        Dim nsstr As XNamespace = ""
        Dim diagnosticlogElement = nsstr.GetName("diagnosticlog")

        Dim result = New XDocument(New XDeclaration("1.0", "UTF-8", Nothing))
        ' Both ends of the window are inclusive, and entries keep their list order.
        result.Add(New XElement(diagnosticlogElement, From element As DiagnosticLogEntry In log
            Where element.messagetime >= starttime AndAlso element.messagetime <= endtime
            Select element.DiagnosticEntryXML()))
        PullLogData = result
    End Function
    Public Shared Function PullTextLogData(ByVal starttime As Date, ByVal endtime As Date, ByVal log As System.Collections.Generic.List(Of DiagnosticLogEntry)) As String
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        For Each element As DiagnosticLogEntry In log
            If element.messagetime >= starttime AndAlso element.messagetime <= endtime Then
                sb.Append(element.ToString)
                sb.Append(vbCrLf)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Off, and any level not listed, returns the enum's zero value.
    ''' </summary>
    Public Shared Function SeverityLevelToTraceEventType(ByVal SeverityLevel As System.Diagnostics.TraceLevel) As System.Diagnostics.TraceEventType
        Select Case SeverityLevel
            Case Diagnostics.TraceLevel.Off
                Return Nothing
            Case Diagnostics.TraceLevel.Info
                Return Diagnostics.TraceEventType.Information
            Case Diagnostics.TraceLevel.Warning
                Return Diagnostics.TraceEventType.Warning
            Case Diagnostics.TraceLevel.Verbose
                Return Diagnostics.TraceEventType.Verbose
            Case Diagnostics.TraceLevel.Error
                Return Diagnostics.TraceEventType.Error
        End Select
    End Function
End Class
