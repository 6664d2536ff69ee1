Imports System.Threading

#If Not NoRegionWarnings Then
#Region " Message Source Flags "
#End If

'These flags define various aspects of a message source

<Flags()> Public Enum MessageSourceFlags
    ''' <summary>
    ''' OneShot is acted on only when the source is found ready. AutoDispose is acted on only
    ''' together with OneShot.
    ''' </summary>
    None = 0
    OneShot = 1         'message source is one shot-or cloned
    AutoDispose = 2     'message source should be disposed on transition if it is one shot
End Enum

#If Not NoRegionWarnings Then
#End Region
#End If

#If Not NoRegionWarnings Then
#Region " IMessageSource "
#End If

'An IMessageSource is something that can tell when a message
'is available and retrieve the message. The result of this
'retrieval, when a message becomes available, sets the result
'of the current state.
Public Interface IMessageSource
    ''' <summary>
    ''' Called once per ready signal, inside the group's call lock. A failure is passed to the
    ''' machine as an exception.
    ''' </summary>
    Function RetrieveMessage() As Object
    ''' <summary>
    ''' Must not be Nothing or throw, or the owning machine is removed from its group.
    ''' </summary>
    ReadOnly Property MessageReadySignal As WaitHandle
    ''' <summary>
    ''' DateTime.MinValue means no timeout. A later value drives the group alarm.
    ''' </summary>
    Property WaitExpiration() As DateTime
    ''' <summary>
    ''' Polled on every pass of the group thread, not only after the signal fires.
    ''' </summary>
    ReadOnly Property MessageReady() As Boolean
    ReadOnly Property Flags() As MessageSourceFlags
End Interface
#If Not NoRegionWarnings Then
#End Region
#End If
