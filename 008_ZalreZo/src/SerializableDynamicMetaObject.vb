' The dynamic binding of SerializableDynamicObject (EngNoSQLDatabaseHandler_45.vb): reading a
' member calls its GetValue(name), writing one calls its SetValue(name, value), and the member
' names come from the delegate the object hands in (its declared and dynamic names).
Friend NotInheritable Class SerializableDynamicMetaObject
    Inherits System.Dynamic.DynamicMetaObject

    ''' <summary>
    ''' This delegate is called again on every GetDynamicMemberNames, so names added after binding
    ''' still show up.
    ''' </summary>
    Private ReadOnly m_GetMemberNames As Func(Of IEnumerable(Of String))

    ''' <summary>
    ''' Restrictions start empty here; each bind result instead carries the type restriction built
    ''' by Restrictions().
    ''' </summary>
    Friend Sub New(ByVal expression As System.Linq.Expressions.Expression, ByVal value As SerializableDynamicObject, ByVal getMemberNames As Func(Of IEnumerable(Of String)))
        MyBase.New(expression, System.Dynamic.BindingRestrictions.Empty, value)
        m_GetMemberNames = getMemberNames
    End Sub

    ''' <summary>
    ''' Matches by name and parameter count over public and non-public instance methods, skipping
    ''' generic definitions, and returns the first match in reflection order. With no match,
    ''' MissingMethodException is thrown at bind time, not when the member is used.
    ''' </summary>
    Private Shared Function ObjectMethod(ByVal name As String, ByVal parameterCount As Integer) As System.Reflection.MethodInfo
        For Each m As System.Reflection.MethodInfo In GetType(SerializableDynamicObject).GetMethods(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Public)
            If m.Name = name AndAlso Not m.IsGenericMethodDefinition AndAlso m.GetParameters().Length = parameterCount Then Return m
        Next
        Throw New MissingMethodException(GetType(SerializableDynamicObject).Name, name)
    End Function

    ''' <summary>
    ''' A rule from a bind is reused only while the target's runtime type equals LimitType; any
    ''' other type makes the binder bind again.
    ''' </summary>
    Private Function Restrictions() As System.Dynamic.BindingRestrictions
        Return System.Dynamic.BindingRestrictions.GetTypeRestriction(Me.Expression, Me.LimitType)
    End Function

    Public Overrides Function BindGetMember(ByVal binder As System.Dynamic.GetMemberBinder) As System.Dynamic.DynamicMetaObject
        ' The expression must be cast to LimitType before an instance method found on
        ' SerializableDynamicObject can be called on it.
        Dim target = System.Linq.Expressions.Expression.Convert(Me.Expression, Me.LimitType)
        ' The member name is baked in as a constant, so each name read gets its own cached rule.
        Dim getCall = System.Linq.Expressions.Expression.Call(target, ObjectMethod("GetValue", 1), System.Linq.Expressions.Expression.Constant(binder.Name))
        Return New System.Dynamic.DynamicMetaObject(getCall, Restrictions())
    End Function

    Public Overrides Function BindSetMember(ByVal binder As System.Dynamic.SetMemberBinder, ByVal value As System.Dynamic.DynamicMetaObject) As System.Dynamic.DynamicMetaObject
        Dim target = System.Linq.Expressions.Expression.Convert(Me.Expression, Me.LimitType)
        ' Converting the assigned value to Object boxes value-type arguments, so one call shape
        ' serves any assigned type.
        Dim setCall = System.Linq.Expressions.Expression.Call(target, ObjectMethod("SetValue", 2), System.Linq.Expressions.Expression.Constant(binder.Name), System.Linq.Expressions.Expression.Convert(value.Expression, GetType(Object)))
        Return New System.Dynamic.DynamicMetaObject(setCall, Restrictions())
    End Function

    Public Overrides Function GetDynamicMemberNames() As IEnumerable(Of String)
        Return m_GetMemberNames()
    End Function
End Class
