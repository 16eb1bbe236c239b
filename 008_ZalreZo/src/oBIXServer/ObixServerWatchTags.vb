Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace oBIXServer

  ''' <summary>A watch's tag subscription contract.</summary>
  Friend MustInherit Class ObixServerWatchTags

    Friend MustOverride Sub Add(ByVal names As IReadOnlyList(Of String))

    Friend MustOverride Sub Remove(ByVal names As IReadOnlyList(Of String))

    Friend MustOverride Sub Close()

    ' Raised with the names of tags that changed.
    Friend Event Changed As Action(Of IReadOnlyList(Of String))

    ''' <summary>
    ''' Does nothing when no handler is attached. Handlers run on the caller's thread.
    ''' </summary>
    Friend Sub RaiseChanged(ByVal names As IReadOnlyList(Of String))
      RaiseEvent Changed(names)
    End Sub

  End Class

End Namespace
