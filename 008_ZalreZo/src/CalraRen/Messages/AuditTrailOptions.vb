' Audit-trail settings serialized by Json.NET under JSON names equal to the field names. Every
' member is a nullable value, and with NullValueHandling.Ignore a member left Nothing is omitted
' from the output, so a message can carry only the settings it sets. On reading, a missing
' property stays Nothing, which lets a consumer tell "not given" apart from an explicit False or
' 0.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class AuditTrailOptions
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="Enabled")>
        Public Enabled As Boolean?

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="TimestampUseUtc")>
        Public TimestampUseUtc As Boolean?

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="RetentionDays")>
        Public RetentionDays As Integer?

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="AuditConfigCrud")>
        Public AuditConfigCrud As Boolean?

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="AuditSaveLoad")>
        Public AuditSaveLoad As Boolean?

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="AuditCsvImport")>
        Public AuditCsvImport As Boolean?

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="AuditCsvExport")>
        Public AuditCsvExport As Boolean?

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="AuditTagValueWrites")>
        Public AuditTagValueWrites As Boolean?

        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, PropertyName:="AuditEngineLifecycle")>
        Public AuditEngineLifecycle As Boolean?
    End Class
End Namespace
