Option Explicit On

Imports System.Runtime.CompilerServices
''' <summary>
''' Holds the latest value for each property name of one parameter. Values can come from the tags or
''' from a file.
''' </summary>
Public Class ClassFileDataSource

    Friend m_ColOfValues As New Dictionary(Of String, Object)
    Friend FileTypeToUse As ClassParameter.ParameterSourceType
    Friend DelegateToUpdateTagValue As ModuleCommon.DelegateUpdateFileValue
    'we need to know if what is being processed is a parameter from a device or a ui (splc interface, asc, ascwrite or trigger)
    Friend ParameterType As String

    ''' <summary>
    ''' An empty PropertyName creates the object with no stored value.
    ''' </summary>
    Public Sub New(InitialValue As Object, InitialTimeStamp As Date, NewParameterType As String, PropertyName As String)

        'if this is called with an unkwown type, you must set the method to update values
        '-->DelegateToUpdateTagValue  
        ParameterType = NewParameterType
        If PropertyName <> "" Then

            Dim NewFileValue As New ClassFileDataSourceValue(InitialValue, InitialTimeStamp)
            ' Keys use the default ordinal comparer, so "Value" and "value" are separate entries.
            m_ColOfValues.Add(PropertyName, NewFileValue)

        End If

    End Sub

    ''' <summary>
    ''' An existing entry is overwritten with no change check. ForceWrite replaces any earlier
    ''' FullWrite flag instead of being combined with it.
    ''' </summary>
    Friend Sub UpdateValueFromTagParamter(Value As Object, TimeStamp As Date, PropertyName As String, ForceWrite As Boolean)
        'this routine sets the value as coming from the tags
        'this will update the changed status and OPC value
        'this routine is called in both cases, when the user writes a value from the UI or when the tag engine sets the value

        If PropertyName <> "" Then

            Dim CommandValueToUse As ClassFileDataSourceValue
            If m_ColOfValues.ContainsKey(PropertyName) Then
                'existing value
                CommandValueToUse = m_ColOfValues(PropertyName)
                CommandValueToUse.LastValue = Value
                CommandValueToUse.LastTimeStamp = TimeStamp
            Else
                'new object
                CommandValueToUse = New ClassFileDataSourceValue(Value, TimeStamp)
                m_ColOfValues.Add(PropertyName, CommandValueToUse)
            End If

            CommandValueToUse.FullWrite = ForceWrite 'add this to allow the user to not force trigger updates

        End If

    End Sub

    ''' <summary>
    ''' Same as UpdateValueFromTagParamter, except that FullWrite is always set to True.
    ''' </summary>
    Friend Sub UpdateValueFromTagParamterWrite(Value As Object, TimeStamp As Date, PropertyName As String)
        'this routine sets the value as coming from the tags, except when needing to write out to the tags
        'this is called in both cases, when the user writes a value from the UI or when the tag engine sets the value
        'this will update the changed status and OPC value

        If PropertyName <> "" Then

            Dim CommandValueToUse As ClassFileDataSourceValue
            If m_ColOfValues.ContainsKey(PropertyName) Then
                'existing value
                CommandValueToUse = m_ColOfValues(PropertyName)
                CommandValueToUse.LastValue = Value
                CommandValueToUse.LastTimeStamp = TimeStamp
            Else
                'new object
                CommandValueToUse = New ClassFileDataSourceValue(Value, TimeStamp)
                m_ColOfValues.Add(PropertyName, CommandValueToUse)
            End If

            CommandValueToUse.FullWrite = True 'force the initial write from tag parameters

        End If

    End Sub

    Friend Sub UpdateValueFromFile(Value As Object, SourceFromFileType As ClassParameter.ParameterSourceType, TimeStamp As Date, PropertyName As String)
        'this routine sets the value as coming from a "file"
        'this will update the opc value only, the actual value will be written to the tags when the MSA file results are being filled

        Try

            If PropertyName <> "" Then

                Dim CommandValueToUse As ClassFileDataSourceValue
                If m_ColOfValues.ContainsKey(PropertyName) Then
                    'existing value
                    CommandValueToUse = m_ColOfValues(PropertyName)
                Else
                    'new object
                    CommandValueToUse = New ClassFileDataSourceValue(Nothing, TimeStamp)
                    m_ColOfValues.Add(PropertyName, CommandValueToUse)
                End If

                ' The delegate is only called when the stored value really changes, so repeated
                ' identical file reads never reach the tags.
                If CommandValueToUse.SingleUpdateValueFromFile(Value, TimeStamp) Then
                    DelegateToUpdateTagValue.Invoke(Value, SourceFromFileType, TimeStamp, PropertyName)
                End If

            End If

        Catch
        End Try

    End Sub

End Class


Public Class ClassFileDataSourceValue


    Friend FullWrite As Boolean
    Friend LastValue As Object
    Friend LastTimeStamp As Date


    Public Sub New(InitialValue As Object, InitialTimeStamp As Date)

        LastValue = InitialValue
        LastTimeStamp = InitialTimeStamp

    End Sub

    ''' <summary>
    ''' Values are compared by their CStr form, so 1 and "1" count as equal. A stored Nothing always
    ''' counts as changed. The timestamp only moves forward on a change, so an unchanged reading
    ''' keeps the earlier timestamp.
    ''' </summary>
    Friend Function SingleUpdateValueFromFile(Value As Object, TimeStamp As Date) As Boolean

        'returns true if the value has really changed

        Try

            Dim HasChanged As Boolean

            If LastValue Is Nothing Then

                HasChanged = True

            Else
                If CStr(Value) <> CStr(LastValue) Then

                    HasChanged = True

                End If

            End If

            If HasChanged Then

                LastTimeStamp = TimeStamp 'add this here and if value has changed to make sure we are not overwriting it accidentally. 20240626
                LastValue = Value

            End If

            Return HasChanged

        Catch
            If Not Object.Equals(Value, LastValue) Then
                LastTimeStamp = TimeStamp
                LastValue = Value
                Return True
            End If
            Return False
        End Try

    End Function

End Class
