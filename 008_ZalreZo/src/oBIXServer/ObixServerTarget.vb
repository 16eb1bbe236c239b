Imports System.Text.RegularExpressions
Imports ZalreZo.oBIXCore

Namespace oBIXServer

''' <summary>
''' One classified oBIX URL target. Built only by <see cref="ObixServerUrl.ResolveTarget"/>
''' and consumed only by the handlers, so the ctor is an unchecked record constructor
''' whose argument present-or-absent combination mirrors the URL segment structure by
''' construction. GroupRef, when present, is the remainder past <c>/Groups/</c> with no
''' leading, trailing or doubled slash, exactly as it appears in the URL path.
''' </summary>
Friend NotInheritable Class ObixServerTarget

    ''' <summary>Classified target kind.</summary>
    Friend ReadOnly Property Kind As ObixServerTargetKind

    ''' <summary>oBIX version the path was written in, so the response versions like the request.</summary>
    Friend ReadOnly Property Version As ObixVersion

    ''' <summary>Targeted absolute href the handlers route on.</summary>
    Friend ReadOnly Property Href As String

    ''' <summary>Group segment past <c>/Groups/</c>; empty for the Groups root.</summary>
    Friend ReadOnly Property GroupRef As String

    ''' <summary>Tag parsed from the segment; Nothing outside Tag.</summary>
    Friend ReadOnly Property TagName As String

    ''' <summary>Raw query <c>limit</c> value; Nothing outside History-service paths (and omitted there).</summary>
    Friend ReadOnly Property Limit As String

    ''' <summary>Parsed Watch target; Nothing outside Watch, WatchLease and WatchPollRefresh paths.</summary>
    Friend ReadOnly Property Watch As ObixServerWatch

    ''' <summary>Validated Member segment carried on Watch.add/remove paths; Nothing elsewhere.</summary>
    Friend ReadOnly Property Member As String

    ''' <summary>Validated oBIX alarm id of the Config/{alarmId} segment; Nothing elsewhere.</summary>
    Friend ReadOnly Property AlarmId As String

    ''' <summary>Validated LogName of a history service target, preserving the original casing. Nothing outside History-service paths.</summary>
    Friend ReadOnly Property LogName As String

    ''' <summary>Tagbrowser visibility path (ClientTagName) behind <c>/Tagbrowser/{Root,Query,Add,Remove}</c> and the SystemInfo parent-tag href; Nothing elsewhere.</summary>
    Friend ReadOnly Property TagPath As String

    ''' <summary>Find-template scope carried into the Export xsl preprocessing instruction; Nothing outside Export paths.</summary>
    Friend ReadOnly Property Download As ObixServerDownload

    ''' <summary>
    ''' No argument is checked here; the valid combinations come from the URL resolver. GroupRef
    ''' defaults to an empty string while the other optional parts default to Nothing. A non-Groups
    ''' target and the Groups root therefore both carry an empty GroupRef, and only Kind tells them
    ''' apart.
    ''' </summary>
    Friend Sub New(kind As ObixServerTargetKind, version As ObixVersion, href As String,
                   Optional groupRef As String = "", Optional tagName As String = Nothing,
                   Optional limit As String = Nothing, Optional watch As ObixServerWatch = Nothing,
                   Optional member As String = Nothing, Optional alarmId As String = Nothing,
                   Optional logName As String = Nothing, Optional tagPath As String = Nothing,
                   Optional download As ObixServerDownload = Nothing)
        Me.Kind = kind
        Me.Version = version
        Me.Href = href
        Me.GroupRef = groupRef
        Me.TagName = tagName
        ' Stored unparsed and Nothing when the query omits limit, so any parsing and range checks
        ' happen in the handlers.
        Me.Limit = limit
        Me.Watch = watch
        Me.Member = member
        Me.AlarmId = alarmId
        ' Kept in the casing it arrived with; nothing here normalises it.
        Me.LogName = logName
        Me.TagPath = tagPath
        Me.Download = download
    End Sub
End Class

End Namespace
