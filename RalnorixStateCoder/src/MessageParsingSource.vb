Imports System
Imports System.Collections
Imports System.Text.RegularExpressions

#Region "Parsing methods"

#Region "IMessageParser Interface"

''' <summary>
''' The parse method 
''' </summary>
''' <remarks></remarks>
Public Delegate Sub ParseMessageAction(ByVal que As Queue, ByRef Chars As Char())

''' <summary>
''' ParseNextExpression is used to mplement ParserNext to specify the portion of the text to be returned, and where
''' to re-start searching next time.
''' </summary>
''' <param name="chars">An array of characters represesnting the input text remaining for processing in the parse queue buffer. </param>
''' <param name="startoffset">A value from 0 to Length specifying the starting position in buffer at which to begin searching. 
''' When ParseNextExpression is first called, this will be set to zero. When subsequently called, this will be the value provided by resumefrom in the previous call.</param>
''' <param name="resumefrom">Indicates if a message was not found and should not be invoked again until more characters are read into the buffer. 
''' If a message is found, this parameter is set to the offset into buffer where the next search should begin.</param>
''' <returns>The length of the characters that should be used as a message or zero if no message is found.</returns>
''' <remarks>This delegate is used to obtain the portion of the input text that will be queued as a reeady message.
''' </remarks>
Public Delegate Function ParseNextFunction(ByVal chars As Char(), ByVal startoffset As Integer, ByRef resumefrom As Integer) As Integer

''' <summary>
''' Class that implements IMessageParser using line breaks, a regular expression or a custom ParseNextFunction.
''' </summary>
Public NotInheritable Class ParsingClass
    Implements IMessageParser

    ''' <summary>
    ''' parseNext serves the LineBreak and Custom modes, and rex serves the RegularExpression mode
    ''' only.
    ''' </summary>
    Private parseNext As ParseNextFunction
    Private parseMode As ParsingType
    Private rex As Regex

    ''' <summary>
    ''' Implements a parsing based on a generic ParseNextFunction or a regular expression
    ''' </summary>
    ''' <param name="que">Input queue used to receive messages.</param>
    ''' <param name="Chars">Array of characters representing the buffer to be parsed.</param>
    ''' <remarks>Readbuffer is left in a state ready to receive more data. </remarks>
    Private Sub Parse(ByVal que As Queue, ByRef Chars As Char()) Implements IMessageParser.Parse

        ' lastpos starts at 0 on each call, because Parsestripfront removes consumed
        ' characters and the buffer always begins with unparsed text.
        Dim lastpos As Integer
        Dim remaining As Integer
        Dim newchars As String
        Dim start As Integer

        Select Case parseMode

            Case ParsingType.LineBreak, ParsingType.Custom


                Do
                    ' The callee sets start to the resume offset, and start equal to lastpos
                    ' means no message. The returned length can be shorter than start -
                    ' lastpos because delimiters are skipped. For example, "ab\r\ncd" from 0
                    ' returns 2 with start 4 and queues "ab".
                    remaining = parseNext(Chars, lastpos, start)
                    If start = lastpos Then
                        Exit Do
                    End If

                    newchars = New String(Chars, lastpos, remaining)
                    que.Enqueue(newchars)
                    lastpos = start
                Loop

                ' Drops the consumed characters. Chars becomes Nothing when everything was
                ' consumed.
                Parsestripfront(start, Chars)


            Case ParsingType.RegularExpression
                ParseRegex(que, Chars)


        End Select


    End Sub

    Private Sub Parsestripfront(ByVal consumed As Integer, ByRef buffer As Char())

        ' A Nothing buffer, rather than an empty array, tells ProcessBytes that nothing
        ' remains to cache.
        If consumed = buffer.Length Then
            ' everything ahead of buffer was succsessfully parsed
            buffer = Nothing
            Exit Sub
        End If

        ' A negative offset leaves the buffer unchanged.
        If consumed < 0 Then
            Exit Sub
        End If

        ' For example, with length 10 and consumed 4, the new array has 6 elements holding
        ' characters 4 to 9. With consumed 0 the whole buffer is copied.
        Dim newbuffer(buffer.Length - consumed - 1) As Char

        Array.Copy(buffer, consumed, newbuffer, 0, newbuffer.Length)

        buffer = newbuffer

    End Sub

    Public Sub New(ByVal ParseType As ParsingType)

        parseMode = ParseType

        ' Only LineBreak is accepted here. Custom and RegularExpression have their own
        ' constructors, and any other value throws.
        Select Case ParseType
            Case ParsingType.LineBreak
                parseNext = New ParseNextFunction(AddressOf ParseLineBreak)
            Case Else
                Throw New StateException("IllegalParameterValue")
        End Select

    End Sub

    Public Sub New(ByVal CustomParser As ParseNextFunction)

        parseMode = ParsingType.Custom
        parseNext = CustomParser

    End Sub

    ''' <summary>
    ''' The regex is built once and reused on every Parse.
    ''' </summary>
    Public Sub New(ByVal Pattern As String, Optional ByVal options As RegexOptions = RegexOptions.None)

        parseMode = ParsingType.RegularExpression
        rex = New Regex(Pattern, options)

    End Sub

    Private Function ParseLineBreak(ByVal chars As Char(), ByVal startoffset As Integer, ByRef resumefrom As Integer) As Integer

        Dim c As Char

        ' Leaving resumefrom equal to startoffset is how "no message" is reported to Parse.
        resumefrom = startoffset

        ' If no terminator is found, the loop ends and the function returns 0, the Integer
        ' default, with resumefrom unchanged.
        For i As Integer = startoffset To UBound(chars)
            c = chars(i)
            ' LF ends a line, and the returned length excludes it.
            If c = Chr(10) Then
                resumefrom = i + 1
                Return i - startoffset
            End If

            If c = Chr(13) Then
                If i = UBound(chars) Then
                    ' Where Cr is the last character in a queue, might be part of a crlf pair. We wait here until 
                    ' more characters are added to the queue to decide whether to remove the cr or wait until the next
                    ' linefeed.
                    Return 0
                End If

                Dim len As Integer = i - startoffset

                If chars(i + 1) = Chr(10) Then
                    ' crlf pair detected, skip the linefeed.

                    resumefrom = i + 2
                    Return len
                End If

                ' A CR followed by any character other than LF also ends a line.
                resumefrom = i + 1
                Return len

            End If

        Next

    End Function

    Private Sub ParseRegex(ByVal que As Queue, ByRef chars As Char())
        Dim start As Integer

        Dim mentry As Match = Nothing

        ' Matches run over the whole buffer each call. Text between matches is discarded, and
        ' only characters after the last match are kept. For example, \d+ on "a12b34c" queues
        ' "12" and "34" and keeps "c".
        Dim mtch As MatchCollection = rex.Matches(New String(chars))

        For Each mentry In mtch
            que.Enqueue(mentry.Value)
        Next

        ' mentry holds the last match. With no match, start stays 0 and the whole buffer is
        ' kept for the next block.
        If Not mentry Is Nothing AndAlso mentry.Success Then
            start = mentry.Index + mentry.Length
        End If

        Parsestripfront(start, chars)

    End Sub

End Class
#End Region

#End Region
