Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports Xunit

Public Class StateCoderTests

    ' Polls the source's signal (each read resynchronises it) for at most 5 s.
    Private Shared Function Ready(src As IMessageSource) As Boolean
        ' SpinUntil calls the lambda repeatedly, and each call blocks up to 20 ms on the handle.
        ' The result is True as soon as one wait succeeds, and False after 5000 ms.
        Return SpinWait.SpinUntil(Function() src.MessageReadySignal.WaitOne(20), 5000)
    End Function

    ''' <summary>
    ''' Reads until RetrieveMessage gives Nothing, which marks the end of the stream, asserting
    ''' readiness before each read so that a source that stops signalling fails the test instead of
    ''' hanging it.
    ''' </summary>
    Private Shared Function Messages(parser As IMessageParser, text As String) As String()
        Dim r As New ParsingStreamReader(New MemoryStream(Encoding.UTF8.GetBytes(text)), parser)
        Dim got As New List(Of String)
        Do
            Assert.True(Ready(r))
            Dim m = r.RetrieveMessage()
            If m Is Nothing Then Return got.ToArray()
            got.Add(m)
        Loop
    End Function

    ''' <summary>
    ''' A custom parser callback that returns the length of the message from start to the next ";"
    ''' and moves resumefrom past it. For "x;y;z" from 0: i = 1, so it returns 1 and sets resumefrom
    ''' to 2. From 4 no ";" is found, so it returns 0 and leaves resumefrom at 4, meaning no
    ''' complete message.
    ''' </summary>
    Private Shared Function Semicolon(chars As Char(), start As Integer, ByRef resumefrom As Integer) As Integer
        Dim i = Array.IndexOf(chars, ";"c, start)
        resumefrom = If(i < 0, start, i + 1)
        Return If(i < 0, 0, i - start)
    End Function

    ''' <summary>
    ''' The message must equal the resource text for the key and must differ from the key itself, so
    ''' a message that is just the key name fails.
    ''' </summary>
    Private Shared Sub Refused(key As String, action As Action)
        Dim ex = Assert.Throws(Of StateException)(action)
        Assert.NotEqual(key, ex.Message)
        Assert.Equal(StateException.GetResourceString(key), ex.Message)
    End Sub

    ' Job 1
    <Fact> Public Sub ParsingReaderSplitsByLineRegexAndCustomParserUntilNothing()
        ' CR LF and a bare LF both end a line; "rest" has no line break after it and is never
        ' delivered.
        Assert.Equal({"one", "two"}, Messages(New ParsingClass(ParsingType.LineBreak), "one" & vbCrLf & "two" & vbLf & "rest"))
        ' Each match of the pattern is one message, so the letters between the digit runs are
        ' dropped.
        Assert.Equal({"12", "34"}, Messages(New ParsingClass("\d+"), "a12b34c"))
        ' "z" has no ";" after it, so the parser never completes it.
        Assert.Equal({"x", "y"}, Messages(New ParsingClass(AddressOf Semicolon), "x;y;z"))
    End Sub

    ' Job 2
    <Fact> Public Sub QueuedStreamCarriesBytesToAnotherThreadUntilClosed()
        Dim qs As New QueuedStream, buf(9) As Byte
        ' Read blocks on a pool thread until the Write below supplies data, then returns the count
        ' it got, which here is 3 of the 10 asked.
        Dim reader = Task.Run(Function() qs.Read(buf, 0, 10))
        qs.Write(New Byte() {1, 2, 3}, 0, 3)
        Assert.True(reader.Wait(5000))
        Assert.Equal(New Byte() {1, 2, 3}, buf.Take(reader.Result).ToArray())
        ' The asynchronous read starts before any data arrives and completes with the two bytes
        ' written 50 ms later.
        Dim early = qs.BeginRead(buf, 0, 10, Nothing, Nothing)
        Task.Delay(50).ContinueWith(Sub(t) qs.Write(New Byte() {4, 5}, 0, 2))
        Assert.Equal(2, qs.EndRead(early))
        Dim pending = qs.BeginRead(buf, 0, 10, Nothing, Nothing)
        ' Closing completes the pending read with 0, and every later read, blocking or
        ' asynchronous, returns 0 at once.
        qs.Close()
        Assert.True(pending.AsyncWaitHandle.WaitOne(5000))
        Assert.Equal(0, qs.EndRead(pending))
        Assert.Equal(0, qs.Read(buf, 0, 10))
        Assert.Equal(0, qs.EndRead(qs.BeginRead(buf, 0, 10, Nothing, Nothing)))
    End Sub

    ' Job 3
    <Fact> Public Sub MessageSourcesSignalAndDeliver()
        Dim manual As New ManualMessageSource
        manual.SendMessage("hi")
        Assert.True(Ready(manual))
        Assert.Equal("hi", manual.RetrieveMessage())
        ' Retrieving the only message clears the signal.
        Assert.False(manual.MessageReadySignal.WaitOne(0))

        Dim always As IMessageSource = New AlwaysSignaledMessageSource
        Assert.True(always.MessageReady AndAlso always.MessageReadySignal.WaitOne(0))
        ' Always signalled, yet it carries no message.
        Assert.Null(always.RetrieveMessage())

        ' A due time and a period of 30 ms make the alarm fire repeatedly, and each firing
        ' delivers True.
        Using alarm As New AlarmMessageSource(TimeSpan.FromMilliseconds(30), TimeSpan.FromMilliseconds(30))
            For i = 1 To 2
                Assert.True(Ready(alarm))
                Assert.Equal(True, alarm.RetrieveMessage())
            Next
        End Using

        Dim delay = Task.Delay(30)
        Dim async As IMessageSource = New AsyncResultMessageSource(delay)
        Assert.True(Ready(async))
        ' The message is the awaited task itself, not its result.
        Assert.Same(delay, async.RetrieveMessage())

        ' Runs a Unix program that exits after a tenth of a second; the message is the Process,
        ' and once retrieved the source is no longer ready.
        Dim proc As IMessageSource = New ProcessMessageSource("/bin/sleep", "0.1")
        Assert.True(Ready(proc))
        Assert.Equal(0, CType(proc.RetrieveMessage(), Process).ExitCode)
        Assert.False(proc.MessageReady)

        Dim qs As New QueuedStream, buf(9) As Byte
        Dim stream As New StreamMessageSource(qs)
        ' Nothing is ready until bytes arrive, and the test then waits for both the signal and
        ' BytesRead = 2, because the message itself is Nothing and the data lands in buf.
        stream.BeginRead(buf, 0, 10)
        Assert.False(stream.MessageReady)
        qs.Write(New Byte() {7, 8}, 0, 2)
        Assert.True(Ready(stream) AndAlso SpinWait.SpinUntil(Function() stream.BytesRead = 2, 5000))
        Assert.Null(stream.RetrieveMessage())

        ' Nothing arrives before WaitExpiration: an alarm set for it wins, as in a machine's group thread.
        Dim idle As New ManualMessageSource With {.WaitExpiration = Now.AddMilliseconds(200)}
        ' The due time is what is left until WaitExpiration, and a zero period makes it fire once.
        ' WaitAny returns index 1, the timer, because nothing is ever sent to idle.
        Using timer As New AlarmMessageSource(idle.WaitExpiration - Now, TimeSpan.Zero)
            Assert.Equal(1, WaitHandle.WaitAny({idle.MessageReadySignal, timer.MessageReadySignal}, 5000))
        End Using
        Assert.Equal(StateException.GetResourceString("MessageSourceTimeout"), New StateTimeoutException(idle).Message)
    End Sub

    ' Job 4
    <Fact> Public Sub TraceListenerKeepsStateCoderEventsAndDumpsCsv()
        Dim listener As New SCTraceListener
        Trace.Listeners.Add(listener)
        Try
            ' Neither a plain string under the StateCoder category nor an object under another
            ' category counts as an event, so the table stays empty.
            Trace.WriteLine("not an event", "StateCoder")
            Trace.WriteLine(listener, "Other")
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Dim table = listener.GetData.Tables(0)
        Assert.Equal(0, table.Rows.Count)
        ' A machine's event would add such a row; every machine is refused by the license check.
        table.Rows.Add("EnterState", Nothing, "Door", "Open, ajar")
        Dim output As New MemoryStream
        listener.DumpCSV(output)
        ' Every field is quoted, Nothing becomes an empty field, and the comma inside the state is
        ' replaced by a space, giving "Open  ajar". The byte order mark that a UTF-8 writer may
        ' emit is trimmed before comparing.
        Assert.Equal("""EventType"",""MachineName"",""MachineType"",""CurrentState"",""MessageSource"",""Message"",""Exception""" & Environment.NewLine &
                     """EnterState"","""",""Door"",""Open  ajar"","""","""",""""" & Environment.NewLine, Encoding.UTF8.GetString(output.ToArray()).TrimStart(ChrW(&HFEFF)))
        ' DumpCSV leaves the caller's stream open.
        Assert.True(output.CanWrite)
    End Sub

    ' Job 5
    <Fact> Public Sub MachinesAreRefusedByTheLicenseCheck()
        ' Covers both ways of giving states, an array and ContainsState attributes, for both
        ' managed and unmanaged machines; each constructor must throw.
        For Each make In New Func(Of Object)() {Function() New ArrayMachine(), Function() New AttributeMachine(),
                                                        Function() New UnmanagedArrayMachine(), Function() New UnmanagedAttributeMachine()}
            Dim ex = Assert.Throws(Of StateException)(make)
            Assert.Equal("No valid license for Ralnorix StateCoder was found.", ex.Message)
            Assert.Equal(StateException.GetResourceString("LicenseViolation"), ex.Message)
        Next
    End Sub

    <Fact> Public Sub LineEndAndUtf8CharacterSplitAcrossReadsArriveWhole()
        Dim qs As New QueuedStream
        Dim r As New ParsingStreamReader(qs, New ParsingClass(ParsingType.LineBreak))
        ' The chunks split "x" LF "a" CR LF "b" é LF so that the CR LF pair falls across two
        ' writes, as do the two UTF-8 bytes of é. The expected messages show the pair counts as
        ' one line end with no empty message, and é arrives as one character.
        Dim chunks = {New Byte() {&H78, 10, &H61, 13}, New Byte() {10, &H62, &HC3}, New Byte() {&HA9, 10}}
        Dim expected = {"x", "a", "b" & ChrW(&HE9)}
        For i = 0 To 2
            qs.Write(chunks(i), 0, chunks(i).Length)
            Assert.True(Ready(r))
            Assert.Equal(expected(i), r.RetrieveMessage())
        Next
        qs.Close()
        Assert.True(Ready(r))
        ' After Close the reader signals once more and delivers Nothing as the end marker.
        Assert.Null(r.RetrieveMessage())
    End Sub

    <Fact> Public Sub ParsingReaderFlagsWaitForStartReadAndQueueTheTail()
        Dim qs As New QueuedStream
        qs.Write(Encoding.UTF8.GetBytes("a;tail"), 0, 6)
        ' With RequireExplicitStart nothing is consumed until StartRead, so all 6 bytes are still
        ' queued. QueueFinalChars makes StopRead turn the unterminated "tail" into a last message.
        Dim r As New ParsingStreamReader(qs, New ParsingClass(AddressOf Semicolon), ParsingStreamReaderFlags.RequireExplicitStart Or ParsingStreamReaderFlags.QueueFinalChars)
        Assert.Equal(6L, qs.Length)
        r.StartRead()
        Assert.Equal("a", r.RetrieveMessage())
        r.StopRead()
        Assert.Equal("tail", r.RetrieveMessage())
        Assert.Null(r.RetrieveMessage())
        ' Bytes still collected one by one when the stream ends come before the end marker.
        Dim bytewise As New QueuedStream
        bytewise.Write(Encoding.UTF8.GetBytes("x;y;"), 0, 4)
        Dim s As New ParsingStreamReader(bytewise, New ParsingClass(AddressOf Semicolon), ParsingStreamReaderFlags.ReadSingleChars)
        ' The stream is closed before any message is read, so the end arrives while bytes are
        ' still being collected one by one.
        bytewise.Close()
        For Each expected In {"x", "y", Nothing}
            Assert.True(Ready(s))
            Assert.Equal(expected, s.RetrieveMessage())
        Next
        ' StartRead is refused when the reader was built without RequireExplicitStart.
        Refused("CantCallStartRead", Sub() Call New ParsingStreamReader(New QueuedStream, New ParsingClass(ParsingType.LineBreak)).StartRead())
    End Sub

    <Fact> Public Sub QueuedStreamKeepsUnreadBytesAndReadByteWaitsForData()
        Dim qs As New QueuedStream, buf(1) As Byte
        qs.Write(New Byte() {1, 2, 3}, 0, 3)
        ' Read takes two bytes and keeps the third queued for ReadByte.
        Assert.Equal(2, qs.Read(buf, 0, 2))
        Assert.Equal(3, qs.ReadByte())
        ' ReadByte on an empty stream blocks until the next Write, and returns -1 once the stream
        ' is closed.
        Dim one = Task.Run(Function() qs.ReadByte())
        qs.Write(New Byte() {4}, 0, 1)
        Assert.Equal(4, one.Result)
        qs.Close()
        Assert.Equal(-1, qs.ReadByte())
    End Sub

    <Fact> Public Sub ReusedAlarmClearsBeforeItFiresAgain()
        Using alarm As New AlarmMessageSource(TimeSpan.FromMilliseconds(20), TimeSpan.Zero)
            Assert.True(Ready(alarm))
            alarm.RetrieveMessage()
            ' Change re-arms the alarm for 300 ms; the signal from the earlier firing must already
            ' be clear, and it is set again only when the new due time passes.
            alarm.Change(TimeSpan.FromMilliseconds(300), TimeSpan.Zero)
            Assert.False(alarm.MessageReadySignal.WaitOne(0))
            Assert.True(Ready(alarm))
        End Using
    End Sub

    <Fact> Public Sub BadArgumentsRaiseStateExceptionsWithResourceMessages()
        ' A null message, a Custom parsing type without a parser, a Nothing async result, a
        ' process id with no process, and a second BeginRead while the first is pending each raise
        ' the resource message for their key.
        Refused("IllegalParameterValue", Sub() Call New ManualMessageSource().SendMessage(Nothing))
        Dim made As Object
        Refused("IllegalParameterValue", Sub() made = New ParsingClass(ParsingType.Custom))
        Refused("InvalidParameterValue", Sub() made = New AsyncResultMessageSource(Nothing))
        Refused("InvalidProcessId", Sub() made = New ProcessMessageSource(Integer.MaxValue))
        Dim stream As New StreamMessageSource(New QueuedStream)
        stream.BeginRead(New Byte(9) {}, 0, 10)
        Refused("AsyncInProgress", Sub() stream.BeginRead(New Byte(9) {}, 0, 10))
    End Sub

End Class

Public Class NamedState
    Inherits DynamicState
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub
End Class

<InitialState> Public Class StartState
    Inherits State
End Class

<FinalState> Public Class DoneState
    Inherits State
End Class

Public Class ArrayMachine
    Inherits StateMachine
    Public Sub New()
        MyBase.New(StateMachineFlags.None, {New NamedState("Start"), New NamedState("Done")})
    End Sub
End Class

''' <summary>
''' States are named by their full type name as a string.
''' </summary>
<ContainsState("Ralnorix.StateCoder.Tests.StartState"), ContainsState("Ralnorix.StateCoder.Tests.DoneState")>
Public Class AttributeMachine
    Inherits StateMachine
End Class

Public Class UnmanagedArrayMachine
    Inherits UnmanagedStateMachine
    Public Sub New()
        MyBase.New(StateMachineFlags.None, {New NamedState("Start"), New NamedState("Done")})
    End Sub
End Class

<ContainsState("Ralnorix.StateCoder.Tests.StartState"), ContainsState("Ralnorix.StateCoder.Tests.DoneState")>
Public Class UnmanagedAttributeMachine
    Inherits UnmanagedStateMachine
End Class
