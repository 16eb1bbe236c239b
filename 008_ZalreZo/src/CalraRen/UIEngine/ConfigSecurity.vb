' Works out a user's dashboard access level from their session and decides whether a user may
' write to a single dashboard object. DashAccessLevel looks up the user's group and gives no
' access to a blank or "Default" group. Otherwise it asks HasDashAccess(session, access) about two
' named rights; that overload checks the session's user name and encrypted password against the
' right's name. The edit-options right outranks the edit-screens right. canWrite lets editors
' write anything; other users need an entry in the object's "secgroups" array that names their
' group with write access.
Imports Newtonsoft.Json.Linq

Namespace CalraRen.UIEngine

Public NotInheritable Class ConfigSecurity

    Public Enum DashboardAccessLevel

        NOACCESS = 0

        Access = 2

        DashAdmin = 3
    End Enum

    Public Enum DashObjectAccess

        NOACCESS = 0

        READ = 1

        WRITE = 2
    End Enum

    Public Const EDITSCREENS As String = "DashboardEditScreens"

    Public Const EDITOPTIONS As String = "DashboardEditOptions"

    Public Shared Function DashAccessLevel(session As WebRESTSession) As DashboardAccessLevel

        Dim group As String
        Dim accesslevel = DashboardAccessLevel.NOACCESS

        If session Is Nothing Then
            group = ""
        Else
            group = OASSecurity.Securities.GetGroupFromUser(session.Username)
        End If
        ' if user is the default then we have no write access to any screens
        If String.IsNullOrWhiteSpace(group) OrElse group = "Default" Then
            ' This check comes before any rights lookup, so a user in the default group gets no
            ' access even if they hold either named right.
            Return DashboardAccessLevel.NOACCESS
        End If

        ' otherwise test for screen edit/create/delete capability
        If HasDashAccess(session, EDITSCREENS) Then accesslevel = DashboardAccessLevel.Access
        ' test for dash admin (edit options)
        If HasDashAccess(session, EDITOPTIONS) Then Return DashboardAccessLevel.DashAdmin

        ' Reached only when the edit-options check failed, so this is Access if the edit-screens
        ' right passed and NOACCESS if it did not.
        Return accesslevel

    End Function

    Public Shared Function HasDashAccess(session As WebRESTSession) As Boolean
        ' Any level other than NOACCESS counts, so both Access (2) and DashAdmin (3) give True.
        Return DashAccessLevel(session) <> 0
    End Function

    Public Shared Function HasDashAccess(session As WebRESTSession, access As String) As Boolean

        ' With no session, empty strings are passed as the credentials.
        Dim user = ""
        Dim pass = ""

        If session IsNot Nothing Then
            user = session.Username
            pass = session.CryptPassword
        End If

        Dim message As String = ""
        Return OASUsers.ValidUserID(user, pass, access, message, True)

    End Function

    Public Shared Function canWrite(obj As JToken, isEditor As Boolean, group As String) As Boolean
        Dim sg As JArray
        Dim SecurityGroupName As String
        Dim SecurityGroupAccess As DashObjectAccess

        ' set for full access
        If isEditor Then Return True

        ' so we are a user for who there is only read access for this object.

        If obj Is Nothing Then Return False
        sg = CType(obj("secgroups"), JArray)
        If sg Is Nothing Then Return False
        For Each item In sg
            SecurityGroupName = CStr(item("name"))
            ' Only an access value of 2 (WRITE) grants write; READ (1) in a matching group still
            ' falls through.
            SecurityGroupAccess = CType(CInt(item("access")), DashObjectAccess)
            If SecurityGroupName = group AndAlso SecurityGroupAccess = DashObjectAccess.WRITE Then
                Return True
            End If
        Next
        ' For group "Ops" and the entry {"name":"Ops","access":1}, no entry passes the check, so
        ' the result is False.
        Return False
    End Function

End Class

End Namespace
