Option Strict Off
Option Explicit On

' Operation type performed on the audited object(s).
Friend Enum AuditOp
    ''' <summary>
    ''' Unknown = 0 is the default; Add is 1 and Write is 7.
    ''' </summary>
    Unknown = 0
    Add
    Update
    Delete
    Bulk     ' select-delete, button-change-selected, import-overwrite
    Reset
    SystemEvent ' addtracker entry of a system cycle event.
    Write    ' to a tag's value
End Enum
