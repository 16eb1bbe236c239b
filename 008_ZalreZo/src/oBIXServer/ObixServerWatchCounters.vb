' Keeps seven independent running Long totals for one watch. Writers add through Interlocked, and
' readers see values through Interlocked.Read, so a 64-bit total is never read half-written, even
' in a 32-bit process. Every add except Answered's update count skips amounts of zero or below, so
' the totals never decrease. Reading several properties in turn does not give a consistent
' snapshot.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Threading

Namespace oBIXServer

  ''' <summary>Cumulative delivery counters for one watch; each stage gets its own
  ''' thread-safe counter.</summary>
  Friend NotInheritable Class ObixServerWatchCounters

    Friend ReadOnly Property TagValuesIn As Long
      Get
        Return Interlocked.Read(m_TagValuesIn)
      End Get
    End Property

    Friend ReadOnly Property EventsBuffered As Long
      Get
        Return Interlocked.Read(m_EventsBuffered)
      End Get
    End Property

    Friend ReadOnly Property ValuesSent As Long
      Get
        Return Interlocked.Read(m_ValuesSent)
      End Get
    End Property

    Friend ReadOnly Property Coalesced As Long
      Get
        Return Interlocked.Read(m_Coalesced)
      End Get
    End Property

    Friend ReadOnly Property Dropped As Long
      Get
        Return Interlocked.Read(m_Dropped)
      End Get
    End Property

    Friend ReadOnly Property UpdatesSent As Long
      Get
        Return Interlocked.Read(m_UpdatesSent)
      End Get
    End Property

    Friend ReadOnly Property BytesOut As Long
      Get
        Return Interlocked.Read(m_BytesOut)
      End Get
    End Property

    ''' <summary>
    ''' The two totals are updated by separate atomic adds. A reader between them can see
    ''' TagValuesIn raised while EventsBuffered is not yet raised.
    ''' </summary>
    Friend Sub AddIn(ByVal tagValues As Long, ByVal events As Long)
      If tagValues > 0 Then Interlocked.Add(m_TagValuesIn, tagValues)
      If events > 0 Then Interlocked.Add(m_EventsBuffered, events)
    End Sub

    ''' <summary>
    ''' This adds to the same total that AddIn's events argument feeds.
    ''' </summary>
    Friend Sub AddBuffered(ByVal events As Long)
      If events > 0 Then Interlocked.Add(m_EventsBuffered, events)
    End Sub

    Friend Sub AddSent(ByVal values As Long)
      If values > 0 Then Interlocked.Add(m_ValuesSent, values)
    End Sub

    Friend Sub AddCoalesced(ByVal events As Long)
      If events > 0 Then Interlocked.Add(m_Coalesced, events)
    End Sub

    Friend Sub AddDropped(ByVal events As Long)
      If events > 0 Then Interlocked.Add(m_Dropped, events)
    End Sub

    ''' <summary>
    ''' UpdatesSent is incremented on every call, even when bytes is 0 or negative. Only the byte
    ''' total skips amounts that are not positive.
    ''' </summary>
    Friend Sub Answered(ByVal bytes As Long)
      Interlocked.Increment(m_UpdatesSent)
      If bytes > 0 Then Interlocked.Add(m_BytesOut, bytes)
    End Sub

    ''' <summary>
    ''' These fields are reached only through Interlocked in this class. That is what keeps each
    ''' read and add whole.
    ''' </summary>
    Private m_TagValuesIn As Long
    Private m_EventsBuffered As Long
    Private m_ValuesSent As Long
    Private m_Coalesced As Long
    Private m_Dropped As Long
    Private m_UpdatesSent As Long
    Private m_BytesOut As Long

  End Class

End Namespace
