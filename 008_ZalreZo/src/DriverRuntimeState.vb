' Mutable runtime state for one driver, grouped as plain Friend fields with no behaviour of its
' own, so whoever holds the instance reads and updates them directly.
Imports System.Collections.Concurrent
Imports System.Text
Imports OAS_DriverBaseLibrary
Imports BrateRa.BrateRa
Imports OpcRcw.Da
Imports OperationalAwareness_Configuration
Imports NormeTra.UaBase

Friend Class DriverRuntimeState
    Friend StepNumber As Integer = 0  'initialize the state
    Friend CurrentTime As Date
    Friend CurrentTimeForUpdates As Date
    Friend LocalIPAddressToUse As String
    Friend LocalPortToUse As Integer
    Friend LocalSerialType As SerialTypes
    Friend LocalIsEnron As Boolean = False
    Friend LogModbus As Boolean = False
    ''' <summary>
    ''' Starts as Nothing, unlike the dictionaries, so it must be assigned before text is appended.
    ''' </summary>
    Friend LogModbusString As StringBuilder
    Friend LocalModbusMaxPerPacketToUse As Integer = Integer.MaxValue 'do not set to zero, zeros mean no bytes
    Friend LocalTimeForCheck As Boolean = False
    Friend LocSpBReady As Boolean = False
    ''' <summary>
    ''' Created with the instance, so entries can be added without a null check.
    ''' </summary>
    Friend BirthTopicsToSend As New Dictionary(Of String, Object)
    Friend ProcessData As Boolean = False
    Friend LocalAllValuesAreBad As Boolean = False
    Friend LocalListOfModbusDevicesToResetLastPoll As New Dictionary(Of String, Object)
End Class
