Imports System.IO
Imports System.Text
Imports System.Threading
Imports Ralnorix.StateCoder

' Reads lines that a producer thread writes into a QueuedStream, with an alarm ticking beside
' them, then tries to build a state machine and dumps what the trace listener collected.
Module Program

    Private Class NamedState
        Inherits DynamicState
        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    Private Class DoorMachine
        Inherits StateMachine
        Public Sub New()
            ' Builds a machine with two states and no flags. This constructor can throw
            ' StateException, which Main catches.
            MyBase.New(StateMachineFlags.None, {New NamedState("Closed"), New NamedState("Open")})
        End Sub
    End Class

    Sub Main()
        Dim listener As New SCTraceListener
        ' Added first so the listener collects trace output from the whole run. It is removed
        ' before the dump.
        Trace.Listeners.Add(listener)

        Dim qs As New QueuedStream
        ' Splits whatever bytes arrive in the queued stream into one message per line break.
        Dim reader As New ParsingStreamReader(qs, New ParsingClass(ParsingType.LineBreak))
        Dim producer As New Thread(Sub()
                                       For Each line In {"temperature 20.5", "temperature 21.0", "door opened", "end"}
                                           Dim bytes = Encoding.UTF8.GetBytes(line & vbCrLf)
                                           qs.Write(bytes, 0, bytes.Length)
                                           ' The pause of 150 ms between lines lets the 200 ms
                                           ' alarm interleave with the lines.
                                           Thread.Sleep(150)
                                       Next
                                   End Sub)
        producer.Start()

        Using alarm As New AlarmMessageSource(TimeSpan.FromMilliseconds(200), TimeSpan.FromMilliseconds(200))
            Do
                ' Waking on either signal, the loop then checks both sources, since both may be
                ' ready at once. If neither signals for 5 s, the loop ends.
                If WaitHandle.WaitAny({reader.MessageReadySignal, alarm.MessageReadySignal}, 5000) = WaitHandle.WaitTimeout Then
                    Console.WriteLine("no message within 5 s")
                    Exit Do
                End If
                If alarm.MessageReady Then Console.WriteLine("alarm:  " & alarm.RetrieveMessage().ToString())
                If reader.MessageReady Then
                    Dim message = reader.RetrieveMessage()
                    ' A Nothing message marks the end of the stream, which comes after qs.Close
                    ' below.
                    If message Is Nothing Then
                        Console.WriteLine("reader: end of stream")
                        Exit Do
                    End If
                    Console.WriteLine("reader: " & message.ToString())
                    ' The producer is done after "end"; closing the stream ends the reader.
                    If message.ToString() = "end" Then qs.Close()
                End If
            Loop
        End Using

        Try
            Dim door As New DoorMachine
            Console.WriteLine("machine built: " & door.ToString())
        Catch ex As StateException
            Console.WriteLine("machine refused: " & ex.Message)
        End Try

        ' Removed so that the dump itself is not collected as more trace rows.
        Trace.Listeners.Remove(listener)
        Dim csv As New MemoryStream
        listener.DumpCSV(csv)
        ' The row count is taken from the first table of the collected data.
        Console.WriteLine("trace dump (" & listener.GetData.Tables(0).Rows.Count & " rows):")
        ' The CSV bytes written to the memory buffer are decoded as UTF-8 for printing.
        Console.Write(Encoding.UTF8.GetString(csv.ToArray()))
    End Sub

End Module
