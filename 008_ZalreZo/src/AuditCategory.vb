Option Strict Off
Option Explicit On

Friend Enum AuditCategory
    ConfigCrud      ' Create/Update/Delete of system configuration
    SaveLoad        ' full-system backups, and backups of lists of drivers, channels, DAS tags, or trigger tags.
    CsvImport
    CsvExport
    TagValueWrite   ' Write of value to a tag
    Lifecycle       ' Application Start/Load/ShutDown events and System Events entries.
    ''' <summary>
    ''' Lifecycle is 5. Members inserted before AlwaysOn continue from 6, while AlwaysOn stays fixed
    ''' at 99.
    ''' </summary>
    AlwaysOn = 99   ' Debug only: enforced for temporary, high-frequency code diagnosis, bypasses user config/checks.
End Enum
