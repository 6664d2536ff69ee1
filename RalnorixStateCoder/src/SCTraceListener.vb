Imports System.IO

' trace listeners can be used by clients to capture events
' as they occur. A standard trace listener could be used which inherits
' from the normal diagnostics trace listener. When that trace listener
' is created, the Flags property can specify on what conditions a trace
' message is generated.

Public Class SCTraceListener
    Inherits System.Diagnostics.TraceListener

    ''' <summary>
    ''' Events are kept in memory, one row each, and the table grows until the listener is
    ''' disposed.
    ''' </summary>
    Private mData As DataSet
    Private mTable As DataTable
    Public MachineNameFilter As String
    Public MachineTypeFilter As String

    ''' <summary>
    ''' Column order here is also the CSV column order in DumpCSV.
    ''' </summary>
    Public Sub New()
        mData = New DataSet
        ' columns: event type, machine name, machine type, state, message source, message, exception
        mData.Tables.Add("TraceEvents")
        mTable = mData.Tables(0)
        mTable.Columns.Add("EventType", GetType(String))
        mTable.Columns.Add("MachineName", GetType(String))
        mTable.Columns.Add("MachineType", GetType(String))
        mTable.Columns.Add("CurrentState", GetType(String))
        mTable.Columns.Add("MessageSource", GetType(String))
        mTable.Columns.Add("Message", GetType(String))
        mTable.Columns.Add("Exception", GetType(String))
    End Sub

    Public ReadOnly Property GetData() As DataSet
        Get
            Return mData
        End Get
    End Property

    ' to implement the base class, override the write and writeline method.
    Public Overrides Sub Write(ByVal message As String)
        'No-op
    End Sub

    Public Overrides Sub Write(ByVal message As Object, ByVal category As String)
        ' Only calls with category "StateCoder" are recorded; the plain string Write and
        ' WriteLine overloads record nothing.
        If category <> "StateCoder" Then Exit Sub
        Dim TraceEvent As StateCoderTraceEvent

        ' DataTable does not guard against concurrent writers; DumpCSV locks the same object,
        ' so rows are never added during a dump.
        SyncLock Me
            Try
                ' Any other message type fails the cast and is ignored.
                TraceEvent = DirectCast(message, StateCoderTraceEvent)
            Catch ex As Exception
                Exit Sub ' not a valid type
            End Try

            ' An event whose machine name equals MachineNameFilter is dropped; an empty or
            ' Nothing filter, or an event with no name, drops nothing.
            If MachineNameFilter <> "" Then
                If TraceEvent.MachineName <> "" Then
                    If MachineNameFilter = TraceEvent.MachineName Then
                        Exit Sub
                    End If
                End If
            End If

            ' Same rule as the name filter, applied to the machine type.
            If MachineTypeFilter <> "" Then
                If TraceEvent.MachineType <> "" Then
                    If MachineTypeFilter = TraceEvent.MachineType Then
                        Exit Sub
                    End If
                End If
            End If

            Dim dr As DataRow
            dr = mTable.NewRow
            dr.BeginEdit()
            ' Fields left unset stay DBNull, which DumpCSV writes as an empty quoted field.
            dr("EventType") = TraceEvent.EventType
            If TraceEvent.MachineName IsNot Nothing Then dr("MachineName") = TraceEvent.MachineName
            dr("MachineType") = TraceEvent.MachineType
            If TraceEvent.CurrentState IsNot Nothing Then dr("CurrentState") = TraceEvent.CurrentState
            If TraceEvent.MessageSource IsNot Nothing Then dr("MessageSource") = TraceEvent.MessageSource
            If TraceEvent.Message IsNot Nothing Then dr("Message") = TraceEvent.Message
            If TraceEvent.ExceptionDescription IsNot Nothing Then dr("Exception") = TraceEvent.ExceptionDescription
            dr.EndEdit()
            mTable.Rows.Add(dr)
            ' Marks the row Unchanged so the table holds no pending-change state for each
            ' event.
            mTable.AcceptChanges()
        End SyncLock
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        'No-op
    End Sub

    Public Overrides Sub WriteLine(ByVal message As Object, ByVal category As String)
        If category <> "StateCoder" Then Exit Sub
        ' Write records the whole event as one row, so WriteLine adds nothing further.
        Write(message, category) ' the write function writes the line
    End Sub

    ' dispose destroys the dataset
    Protected Overrides Sub Dispose(ByVal IsDisposing As Boolean)
        If IsDisposing Then
            If Not mData Is Nothing Then
                ' Fields are cleared so the DataSet can be collected even while the listener
                ' is still referenced.
                mData.Dispose()
                mData = Nothing
                mTable = Nothing
            End If
        End If
        GC.SuppressFinalize(Me)
        MyBase.Dispose(IsDisposing)
    End Sub

    ' dump CSV - this is to demo how to translate the dataset to a flat file.
    Public Sub DumpCSV(ByVal outputstream As Stream)
        ' values that are not strings are written as empty fields
        Dim sw As New StreamWriter(outputstream)
        ' The writer is flushed but never closed, so outputstream stays open and the caller
        ' remains its owner.
        Dim dc As DataColumn
        Dim StartCol As Boolean
        Dim dr As DataRow
        Dim value As Object
        Dim strValue As String

        StartCol = True

        SyncLock Me

            For Each dc In mTable.Columns
                If Not StartCol Then
                    sw.Write(",")
                Else
                    StartCol = False
                End If
                sw.Write(""""c & dc.ColumnName & """"c)
            Next

            sw.WriteLine()

            For Each dr In mTable.Rows
                StartCol = True
                For Each value In dr.ItemArray
                    If Not StartCol Then
                        sw.Write(",")
                    Else
                        StartCol = False
                    End If
                    ' DBNull values from unset fields take the else branch and become "".
                    If TypeOf value Is String Then
                        strValue = CStr(value)
                        ' Commas become spaces instead of being escaped. Quotes are doubled,
                        ' and line breaks, such as those in an exception's ToString, stay
                        ' inside the quoted field.
                        strValue = strValue.Replace(","c, " "c).Replace("""", """""")
                        sw.Write(""""c & strValue & """"c)
                    Else
                        sw.Write("""""")
                    End If
                Next
                sw.WriteLine()
            Next

            sw.Flush()

        End SyncLock
    End Sub
End Class
