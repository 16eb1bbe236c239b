' Stores NorbeTecGateway alarm events and a target string in a JSON file in the configuration
' folder. Load reads the file into a dictionary keyed by alarm id and marks each entry as
' restored. Save rewrites the whole file from the collection it is given, through a temporary
' file.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' One stored alarm slot. Load sets Restored, but Save never writes it, so it lives only in memory.
''' </summary>
Friend NotInheritable Class NorbeTecGatewayEvent
    Friend AlarmId As String = ""
    Friend Serial As String = ""
    Friend AlarmTimeTicks As Long
    Friend AckSent As Boolean
    Friend Restored As Boolean
End Class

Friend Module NorbeTecGatewayStore

    ' configFilesDir/<Shortname>.NorbeTecGateway holds the target and the
    ' stored event slots; each slot is {alarmId, serial, alarmTime (ticks), ackSent}.

    Private Function FilePath() As String
        Return OASSystem.configFilesDir & Path.DirectorySeparatorChar & OEMSettings.OEM_Short_Product_Name & ".NorbeTecGateway"
    End Function

    ''' <summary>
    ''' Returns events keyed by AlarmId with case-sensitive ordinal comparison. It clears target
    ''' first, so a missing or unreadable file leaves target blank.
    ''' </summary>
    Friend Function Load(ByRef target As String) As Dictionary(Of String, NorbeTecGatewayEvent)
        Dim results As New Dictionary(Of String, NorbeTecGatewayEvent)(StringComparer.Ordinal)
        target = ""
        Try
            Dim storePath As String = FilePath()
            If File.Exists(storePath) = False Then Return results

            Dim doc As JObject = JObject.Parse(File.ReadAllText(storePath))
            Dim targetToken As JToken = doc.Item("target")
            If targetToken Is Nothing = False Then target = targetToken.ToString()

            ' A missing or non-array events entry leaves only the target loaded.
            Dim eventsArray As JArray = TryCast(doc.Item("events"), JArray)
            If eventsArray Is Nothing Then Return results
            For Each eventToken As JToken In eventsArray
                Dim eventObject As JObject = TryCast(eventToken, JObject)
                If eventObject Is Nothing Then Continue For
                Dim entry As New NorbeTecGatewayEvent
                entry.AlarmId = CStr(eventObject.Item("alarmId"))
                entry.Serial = CStr(eventObject.Item("serial"))
                entry.AlarmTimeTicks = CLng(eventObject.Item("alarmTime"))
                entry.AckSent = CBool(eventObject.Item("ackSent"))
                entry.Restored = True
                ' Entries without an alarm id or serial are dropped, and a repeated alarm id keeps
                ' the last one read.
                If String.IsNullOrEmpty(entry.AlarmId) = False AndAlso _
                   String.IsNullOrEmpty(entry.Serial) = False Then results(entry.AlarmId) = entry
            Next
        Catch ex As Exception
            ' A failure partway through keeps the target and the entries read before it.
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("NorbeTecGatewayStore: Load: " & ex.Message)
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Logs and returns False on any failure. Because Restored is not saved, every reloaded entry
    ''' comes back marked restored.
    ''' </summary>
    Friend Function Save(ByVal target As String, ByVal events As IEnumerable(Of NorbeTecGatewayEvent)) As Boolean
        Try
            Dim eventsArray As New JArray
            For Each evt As NorbeTecGatewayEvent In events
                Dim eventObject As New JObject
                eventObject("alarmId") = evt.AlarmId
                eventObject("serial") = evt.Serial
                eventObject("alarmTime") = evt.AlarmTimeTicks
                eventObject("ackSent") = evt.AckSent
                eventsArray.Add(eventObject)
            Next

            Dim doc As New JObject
            doc("target") = target
            doc("events") = eventsArray

            Dim storePath As String = FilePath()
            ' The JSON is written to a .tmp file first and then moved over the store, so a failed
            ' write leaves the previous file in place instead of a partial one.
            Dim tempPath As String = storePath & ".tmp"
            File.WriteAllText(tempPath, doc.ToString(Formatting.None))
            File.Move(tempPath, storePath, True)
            Return True
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("NorbeTecGatewayStore: Save: " & ex.Message)
            Return False
        End Try
    End Function

End Module
