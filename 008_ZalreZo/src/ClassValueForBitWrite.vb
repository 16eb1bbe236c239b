' Keeps integer values in the shared ModbusInts store, nested by driver name, then integer type
' name, then address string. For example, driver "D1", A32Bit and address 40 are held at
' ModbusInts("D1")("A32Bit")("40"). UpdateValue writes under a lock on ModbusInts, creating
' missing levels as it goes, and Value reads back under the same lock.
Imports System
Imports System.Collections.Generic
Public Class ClassValueForBitWrite

    Friend IntegerType As IntegerTypes
    Friend Ready As Boolean = False

    Public Sub New()
    End Sub


    Public Enum IntegerTypes
        None = 0
        A16Bit = 1
        A32Bit = 2
        A64Bit = 3
    End Enum
    Friend Sub UpdateValue(ByVal NewIntegerType As IntegerTypes, ByVal NewValue As Object, ByVal DriverName As String, ByVal Address As Integer)

        ' An empty driver name stores nothing and leaves IntegerType and Ready unchanged.
        If DriverName = "" Then Exit Sub

        IntegerType = NewIntegerType

        SyncLock ModbusInts
            Dim MyDriver As Dictionary(Of String, Object)
            If ModbusInts.ContainsKey(DriverName) = True Then
                MyDriver = ModbusInts.Item(DriverName)
            Else
                MyDriver = New Dictionary(Of String, Object)
                ModbusInts.Add(DriverName, MyDriver)
            End If

            Dim MyDictionary As Dictionary(Of String, Object)
            ' Enum ToString yields the member name, so the key is text such as "A16Bit", not the
            ' number.
            If MyDriver.ContainsKey(NewIntegerType.ToString) = True Then
                MyDictionary = MyDriver.Item(NewIntegerType.ToString)
            Else
                MyDictionary = New Dictionary(Of String, Object)
                MyDriver.Add(NewIntegerType.ToString, MyDictionary)
            End If
            If MyDictionary.ContainsKey(Address.ToString) = True Then
                ' A value at an existing address is overwritten, so only the latest value is kept.
                MyDictionary.Item(Address.ToString) = NewValue
            Else
                MyDictionary.Add(Address.ToString, NewValue)
            End If
        End SyncLock

        ' Ready becomes True after the first store and is not reset anywhere in this class.
        Ready = True

    End Sub
    ''' <summary>
    ''' Returns Nothing when the driver, type or address is absent, which cannot be told apart from
    ''' a stored Nothing.
    ''' </summary>
    Friend Function Value(ByVal NewIntegerType As IntegerTypes, ByVal DriverName As String, ByVal Address As Integer) As Object

        SyncLock ModbusInts

            Dim MyDriver As Dictionary(Of String, Object)
            If ModbusInts.ContainsKey(DriverName) = True Then
                MyDriver = ModbusInts.Item(DriverName)
            Else
                Return Nothing
            End If

            Dim MyDictionary As Dictionary(Of String, Object)
            If MyDriver.ContainsKey(NewIntegerType.ToString) = True Then
                MyDictionary = MyDriver.Item(NewIntegerType.ToString)
            Else
                Return Nothing
            End If

            If MyDictionary.ContainsKey(Address.ToString) = True Then
                Return MyDictionary.Item(Address.ToString)
            Else
                Return Nothing
            End If
        End SyncLock

    End Function

End Class
