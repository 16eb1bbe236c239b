' Two enumerations give integer access levels, each starting at zero.
Namespace CalraRen

    Public Enum DashObjectAccess
        NOACCESS
        READ
        WRITE
    End Enum

    Public Enum DashboardAccessLevel
        NOACCESS
        ''' <summary>
        ''' Value 1 is skipped: NOACCESS is 0, Access is 2.
        ''' </summary>
        Access = 2
        DashAdmin = 3
    End Enum

End Namespace
