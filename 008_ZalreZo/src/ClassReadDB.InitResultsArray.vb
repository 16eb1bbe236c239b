' Builds the result buffer that ClassReadDB returns for one chart or query. InitResultsArray
' reallocates m_ResultData, fills fixed header slots 0 to 11 from the reader's settings and the
' license flags, and then writes one tag path per field starting at m_NumberOfHeaderRows. Done
' only raises m_OkToDelete. The file also declares three parameterless delegate types.
Option Strict Off
Option Explicit On

Imports Microsoft.Data.SqlClient
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports System.Text.Json.Serialization
Imports System.Text.Json
Imports Microsoft.Azure.Devices.Client
Imports Microsoft.Azure.Devices
Imports Newtonsoft.Json.Linq
Imports System.IO.Compression
Imports System.Device.Gpio

Partial Friend Class ClassReadDB

    Public Delegate Sub CreateOpenMethod()
    Public Delegate Sub OpenMethod()
    Public Delegate Sub OpenMethod_2()

    Private Sub InitResultsArray()
        Try
            ' ReDim takes an upper bound, so the array has one more element than this sum. For
            ' example, 12 header rows, 2 fields, 3 fields per point and 10 samples give 12 + 6 +
            ' 22 + 2 = 42, which is indices 0 to 42. Without Preserve, all earlier contents are
            ' discarded.
            ReDim m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * (m_ProcessNumberOfSamples + 1) + m_NumberOfFields)
            m_ResultData(0) = 1
            m_ResultData(1) = m_MatchingIndex
            m_ResultData(2) = 3 'Field count
            m_ResultData(3) = 0 'Field Sample Rate
            m_ResultData(4) = m_NumberOfFields 'Number of data sources
            m_ResultData(5) = 0
            ' In query-string mode, slots 6, 7 and 9 are never assigned, so they stay Nothing
            ' after the ReDim.
            If m_UseQueryString = False Then
                m_ResultData(6) = m_StartDateTime 'Historical start date time
                m_ResultData(7) = m_EndDateTime 'Historical end date time
            End If
            m_ResultData(8) = m_ProcessSampleRate 'Process sample rate
            If m_UseQueryString = False Then
                m_ResultData(9) = m_TimeFrame 'Time frame
            End If
            m_ResultData(10) = m_ChartInstanceGUID
            ' Slot 11 gets 4 if licenses were not scanned or both are full, 1 for full TrendNET
            ' only, 3 for full Web only, 2 for any partial license, and 0 for none.
            If LicenseScanned Then
                If TrendNET_License And WebTrend_License Then
                    If FullyLicensed Then
                        m_ResultData(11) = 4
                    Else
                        m_ResultData(11) = 2
                    End If
                    'Both Web and TrendNET Enabled
                ElseIf TrendNET_License Then
                    If FullyLicensed Then
                        m_ResultData(11) = 1
                    Else
                        m_ResultData(11) = 2
                    End If
                    'TrendNet Enabled
                ElseIf WebTrend_License Then
                    If FullyLicensed Then
                        m_ResultData(11) = 3
                    Else
                        m_ResultData(11) = 2
                    End If
                    'Web Enabled
                Else
                    m_ResultData(11) = 0
                    'Neither Enabled
                End If
            Else
                m_ResultData(11) = 4
            End If

            Dim TempI As Integer
            ' Tag paths start at m_NumberOfHeaderRows. Fewer than 12 header rows would overwrite
            ' header slots, and m_FullTagPaths needs at least m_NumberOfFields entries.
            For TempI = 0 To m_NumberOfFields - 1
                m_ResultData(m_NumberOfHeaderRows + TempI) = m_FullTagPaths(TempI)
            Next TempI
        Catch excep As Exception
            If m_LogTransactionsReadDB Then LogCustomString("ReadDB" & m_Name, "InitResultsArray: Main Exception: " & excep.Message)
            If m_LogErrors Then LogError("ClassReadDB: InitResultsArray: Main Exception: " & excep.Message)
        End Try
    End Sub

    Public Sub Done()
        m_OkToDelete = True
    End Sub

End Class
