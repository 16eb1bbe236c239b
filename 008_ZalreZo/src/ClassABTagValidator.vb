Imports AutomatedSolutions.ASCommStd
Imports AutomatedSolutions.ASCommStd.AB

''' <summary>
''' Reads Allen-Bradley Logix tags through one channel and checks whether a configured data type can
''' hold the type the controller reports. Open a ScanContext first, then call ReadOne any number of
''' times, then call CloseChannel.
''' </summary>
Public Class ClassABTagValidator

    Public Class TagResult
        Public Property Tag As String
        Public Property Address As String
        Public Property Good As Boolean
        Public Property [Error] As String
        ' Native PLC type name of the value AB reports for Address, mapped from
        ' the vendor type to our canonical set (BOOL, SINT, INT, DINT, LINT, USINT,
        ' UINT, UDINT, ULINT, REAL, LREAL, STRING). Empty if unknown or if the read failed.
        Public Property NativeType As String
    End Class

    ''' <summary>
    ''' One channel with a single reusable item, plus the last error text raised by that item. Calls
    ''' on one context share this state, so they have to run one at a time.
    ''' </summary>
    Public Class ScanContext
        Friend Channel As Logix.Net.Channel
        Friend Item As Logix.Item
        Friend LastErr As String = ""
    End Class

    ''' <summary>
    ''' Returns Nothing and sets errMsg on failure; errMsg is left untouched on success. The route
    ''' path is built from the parts unless the model is Micro800 or ip already holds a comma. For
    ''' example, ip "plc1" with backplane 1 and slot 0 becomes "plc1,1,0".
    ''' </summary>
    Public Shared Function OpenChannel(ip As String, backplane As Integer, slot As Integer, model As String, ByRef errMsg As String) As ScanContext
        Dim ch As Logix.Net.Channel = Nothing
        Try
            Dim ctx As New ScanContext
            ch = New Logix.Net.Channel
            Dim isMicro800 As Boolean = (String.Equals(model, "Micro800", StringComparison.OrdinalIgnoreCase))
            Dim routePath As String = If(isMicro800 OrElse ip.Contains(","), ip, ip & "," & backplane.ToString() & "," & slot.ToString())
            Dim dev As New Logix.Device(routePath)
            dev.RoutePath = routePath
            dev.Model = If(isMicro800, Logix.Model.Micro800, Logix.Model.LogixIO)
            dev.TimeoutConnect = 3000
            dev.TimeoutTransaction = 1500
            Dim grp As New Logix.Group(False, 1000)
            Dim itm As New Logix.Item
            ch.Devices.Add(dev)
            dev.Groups.Add(grp)
            grp.Items.Add(itm)
            itm.HWTagType = Logix.TagType.STD
            ctx.Channel = ch
            ctx.Item = itm
            ' The handler captures ctx, so errors the item raises during a read are stored where
            ' ReadOne can report them in place of a generic message.
            AddHandler itm.Error, Sub(s, e) ctx.LastErr = "Error " & e.ErrorCode.ToString() & ": " & e.Message
            Return ctx
        Catch ex As Exception
            errMsg = ex.Message
            ' Disposal is best-effort, so errMsg keeps the original exception's message.
            Try
                If ch IsNot Nothing Then ch.Dispose()
            Catch
            End Try
            Return Nothing
        End Try
    End Function

    Public Shared Function ReadOne(ctx As ScanContext, tag As String, address As String) As TagResult
        Dim r As New TagResult With {.Tag = tag, .Address = address}
        ' Cleared first so that an error left over from the previous tag is not reported against
        ' this one.
        ctx.LastErr = ""
        Try
            ' The same item is pointed at each new address in turn, rather than a new item being
            ' made per tag.
            ctx.Item.HWTagName = address
            ctx.Item.Read()
            If ctx.Item.Quality = Quality.Good Then
                r.Good = True
                Try
                    ' If Values is not an Object array, the cast throws and is caught below. Good
                    ' stays True and NativeType stays empty.
                    Dim arrayValues As Array = CType(ctx.Item.Values, Object())
                    If arrayValues IsNot Nothing AndAlso arrayValues.Length > 0 Then
                        r.NativeType = MapNativeType(arrayValues.GetValue(0))
                    End If
                Catch
                    ' ignore - NativeType stays empty
                End Try
            Else
                r.Good = False
                ' The error event's text is preferred; otherwise the quality value itself is
                ' reported.
                r.Error = If(ctx.LastErr <> "", ctx.LastErr, "Quality: " & ctx.Item.Quality.ToString())
            End If
        Catch ex As Exception
            r.Good = False
            r.Error = If(ctx.LastErr <> "", ctx.LastErr, ex.Message)
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Classifies only the first element's CLR type. Byte and Char arrays count as STRING, so an
    ''' Int32 gives "DINT" and a Byte() gives "STRING".
    ''' </summary>
    Private Shared Function MapNativeType(v As Object) As String
        If v Is Nothing Then Return ""
        If TypeOf v Is Byte() OrElse TypeOf v Is Char() Then Return "STRING"
        Select Case Type.GetTypeCode(v.GetType())
            Case TypeCode.Boolean : Return "BOOL"
            Case TypeCode.SByte : Return "SINT"
            Case TypeCode.Int16 : Return "INT"
            Case TypeCode.Int32 : Return "DINT"
            Case TypeCode.Int64 : Return "LINT"
            Case TypeCode.Byte : Return "USINT"
            Case TypeCode.UInt16 : Return "UINT"
            Case TypeCode.UInt32 : Return "UDINT"
            Case TypeCode.UInt64 : Return "ULINT"
            Case TypeCode.Single : Return "REAL"
            Case TypeCode.Double : Return "LREAL"
            Case TypeCode.String : Return "STRING"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Groups a type name into a kind, ignoring case and surrounding spaces. It also accepts STR
    ''' and DWORD, and returns "" for names it does not know.
    ''' </summary>
    Private Shared Function TypeKind(name As String) As String
        Select Case (If(name, "")).Trim().ToUpperInvariant()
            Case "STR", "STRING" : Return "string"
            Case "BOOL" : Return "bool"
            Case "SINT", "USINT", "INT", "UINT", "DINT", "UDINT", "DWORD", "LINT", "ULINT" : Return "int"
            Case "REAL", "LREAL" : Return "float"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns the bit width for integer names, or 0 for any other name.
    ''' </summary>
    Private Shared Function IntWidth(name As String) As Integer
        Select Case (If(name, "")).Trim().ToUpperInvariant()
            Case "SINT", "USINT" : Return 8
            Case "INT", "UINT" : Return 16
            Case "DINT", "UDINT", "DWORD" : Return 32
            Case "LINT", "ULINT" : Return 64
            Case Else : Return 0
        End Select
    End Function

    Private Shared Function FloatBits(name As String) As Integer
        Return If(String.Equals((If(name, "")).Trim(), "LREAL", StringComparison.OrdinalIgnoreCase), 64, 32)
    End Function

    ''' <summary>
    ''' Any name other than LREAL is treated as a 24-bit mantissa. This is the number of integer
    ''' bits the float can hold exactly.
    ''' </summary>
    Private Shared Function FloatMantissa(name As String) As Integer
        Return If(String.Equals((If(name, "")).Trim(), "LREAL", StringComparison.OrdinalIgnoreCase), 53, 24)
    End Function

    ''' <summary>
    ''' An unknown kind on either side, a configured string, or a bool on either side is accepted.
    ''' Any float into an integer is rejected, and signedness is ignored. For example, REAL for DINT
    ''' gives 24 &gt;= 32, which is False. LREAL for DINT gives 53 &gt;= 32, which is True. INT for
    ''' UINT gives 16 &gt;= 16, which is True.
    ''' </summary>
    Private Shared Function CanRepresent(configured As String, nativeT As String) As Boolean
        Dim ck As String = TypeKind(configured)
        Dim nk As String = TypeKind(nativeT)
        If ck = "" OrElse nk = "" Then Return True
        If ck = "string" Then Return True
        If nk = "string" Then Return False
        If nk = "bool" Then Return True
        If ck = "bool" Then Return True
        If nk = "float" Then
            Return If(ck = "int", False, FloatBits(configured) >= FloatBits(nativeT))
        End If
        If ck = "float" Then
            Return FloatMantissa(configured) >= IntWidth(nativeT)
        End If
        Return IntWidth(configured) >= IntWidth(nativeT)
    End Function

    ''' <summary>
    ''' The argument order is the reverse of CanRepresent's, so both values are passed through
    ''' swapped.
    ''' </summary>
    Public Shared Function IsTypeIncompatible(nativeType As String, configuredType As String) As Boolean
        Return Not CanRepresent(configuredType, nativeType)
    End Function

    ''' <summary>
    ''' Accepts Nothing, and swallows errors from Dispose.
    ''' </summary>
    Public Shared Sub CloseChannel(ctx As ScanContext)
        Try
            If ctx IsNot Nothing AndAlso ctx.Channel IsNot Nothing Then ctx.Channel.Dispose()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each tuple is read as (tag name, address). If the channel cannot be opened, an empty list
    ''' comes back with errMsg set. Per-tag failures appear only in the returned results, and the
    ''' channel is closed in Finally even if a read throws.
    ''' </summary>
    Public Shared Function ValidateABLogix(ip As String, backplane As Integer, slot As Integer, model As String,
                                        tags As List(Of Tuple(Of String, String)),
                                        ByRef errMsg As String) As List(Of TagResult)
        Dim out As New List(Of TagResult)()
        Dim ctx As ScanContext = OpenChannel(ip, backplane, slot, model, errMsg)
        If ctx Is Nothing Then Return out

        Try
            For Each t As Tuple(Of String, String) In tags
                out.Add(ReadOne(ctx, t.Item1, t.Item2))
            Next
        Finally
            CloseChannel(ctx)
        End Try
        Return out
    End Function

End Class
