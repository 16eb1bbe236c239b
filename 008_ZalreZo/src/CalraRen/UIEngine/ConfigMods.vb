Imports Newtonsoft.Json.Linq

Namespace CalraRen.UIEngine

Public NotInheritable Class ConfigMods

    ''' <summary>
    ''' Removes every connector whose start or end references the item; does nothing when the screen
    ''' has no connectors array.
    ''' </summary>
    Public Shared Sub RemoveAssociatedConnectors(s As JToken, iid As String)
        Dim removelist As List(Of JToken)
        Dim connectors = CType(s("connectors"), JArray)
        If connectors Is Nothing Then Return
        removelist = New List(Of JToken)
        For Each item In connectors
            If CStr(item("start")?("si")?.Value(Of String)) <> iid AndAlso CStr(item("end")?("si")?.Value(Of String)) <> iid Then Continue For
            removelist.Add(item)
        Next

        ' Matches are collected first and removed afterwards, because removing from the array
        ' while enumerating it would break the loop.
        For Each item In removelist
            item.Remove()
        Next

    End Sub

    Public Shared Sub RemoveItemFromGroup(s As JToken, iid As String)

        Dim removelist As JArray
        Dim groups = CType(s("groups"), JArray)
        If groups Is Nothing Then Return

        ' A group left with fewer than two items is deleted, even if it never contained the item.
        For Each group As JToken In groups
            ' current list of items in the group
            removelist = CType(group("items"), JArray)
            ' rebuild group
            Dim newgroup = New JArray()
            For Each el In CType(group("items"), IEnumerable(Of JToken))
                Dim s1 = CStr(el)
                If s1 <> iid Then
                    newgroup.Add(s1)
                End If
            Next
            ' check if list has shrunk
            If newgroup.Count <> removelist.Count Then
                group("items") = newgroup
            End If

            If group("items").Count < 2 Then

                group.Remove()
                ' Stops right after removing a group, since the enumeration cannot continue over a
                ' modified array; later groups are left unchecked.
                Exit Sub
            End If
        Next

    End Sub

    Public Shared Sub DeleteScreenItem(s As JToken, iid As String)

        Dim items = CType(s("items"), JArray)
        ' Only the first item with a matching id is removed; exiting immediately avoids continuing
        ' over the modified array.
        For Each item In items
            If iid = CStr(item("id")) Then
                item.Remove()
                Exit For
            End If
        Next

        ' Connectors and group membership are cleaned up even when no item matched.
        RemoveAssociatedConnectors(s, iid)
        RemoveItemFromGroup(s, iid)


    End Sub

    ''' <summary>
    ''' sub to update portions of screen items that are passed
    ''' ideally we would go to a json merging algorithm
    ''' </summary>
    ''' <param name="olditem"></param>
    ''' <param name="item"></param>
    Public Shared Sub modifyScreenItem(olditem As JToken, item As JToken)

        Dim oldToken As JToken
        Dim newToken As JToken
        ' check if shape is part of change
        If item("shape") IsNot Nothing Then
            oldToken = olditem("shape")
            newToken = item("shape")
            If oldToken IsNot Nothing Then
                oldToken.Replace(newToken)
            Else
                olditem("shape") = newToken
            End If
        End If

        ' same property change for config
        If item("config") IsNot Nothing Then
            oldToken = olditem("config")
            newToken = item("config")
            If oldToken Is Nothing Then
                olditem("config") = newToken
            Else
                ' Config is merged one level deep: incoming top-level properties overwrite, and
                ' others in the old config are kept. Assumes config is an object.
                For Each jt As JToken In CType(newToken, IEnumerable(Of JToken))
                    Dim prop As JProperty = CType(jt, JProperty)

                    If oldToken(prop.Name) IsNot Nothing Then
                        oldToken(prop.Name).Replace(newToken(prop.Name))
                    Else
                        oldToken(prop.Name) = newToken(prop.Name)
                    End If
                Next
            End If
        End If

        'once the lock is removed from an object, it is more likely that the
        'name of the object could change
        If item("name") IsNot Nothing Then
            olditem("name") = item("name")
        End If

        ' Lock is copied from the change only when the change carries one.
        If item("lock") IsNot Nothing Then
            olditem("lock") = item("lock")
        End If

    End Sub

End Class

End Namespace
