Option Strict On
Option Infer Off

Imports System.Globalization

Namespace oBIXServer
''' <summary>
''' A table of one engine property answer, each row keyed by its Tag entry and each cell found by
''' column name. Instances come only from FromEngine.
''' </summary>
Friend NotInheritable Class ObixServerPropertyRows

#Region "Fields"
  Private ReadOnly m_Indexes As Dictionary(Of String, Integer)

#End Region

#Region "Constructors"
  Private Sub New(ByVal indexes As Dictionary(Of String, Integer), ByVal rowList As List(Of KeyValuePair(Of String, Object())))

    m_Indexes = indexes

    Rows = rowList

  End Sub

#End Region

#Region "Properties"
  Friend ReadOnly Property Rows As IReadOnlyList(Of KeyValuePair(Of String, Object()))

#End Region

#Region "Functions"
  Friend Shared Function TextsOf(ByVal value As Object) As IReadOnlyList(Of String)

    '-- a String array is taken as it is, an Object array entry by entry
    Dim stringArray As String() = TryCast(value, String())

    If stringArray IsNot Nothing Then
      ' Nothing entries become "", so callers never see Nothing in the list.
      Return stringArray.Select(Function(text) If(text, "")).ToArray
    End If

    Dim objectArray As Object() = TryCast(value, Object())

    If objectArray IsNot Nothing Then
      Return objectArray.Select(Function(item) TextOf(item)).ToArray
    End If

    ' Any other value, including Nothing or a single text, gives an empty list rather than a
    ' failure.
    Return Array.Empty(Of String)()

  End Function

  ''' <summary>
  ''' Nothing for Nothing, Booleans, text that is not a number, values that cannot convert, NaN and
  ''' infinity. Booleans are refused even though converting would turn True into a number.
  ''' </summary>
  Friend Shared Function NumberOf(ByVal value As Object) As Double?

    If value Is Nothing OrElse TypeOf value Is Boolean Then Return Nothing

    Dim number As Double

    '-- text may carry a number, like "0002" or "10 "
    Dim text As String = TryCast(value, String)

    If text IsNot Nothing Then

      ' NumberStyles.Float takes " 10 " as 10 and "1e3" as 1000, but not "1,000", which has a
      ' group separator.
      If Not Double.TryParse(text.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return Nothing

    ElseIf TypeOf value Is IConvertible Then

      Try
        number = Convert.ToDouble(value, CultureInfo.InvariantCulture)
      Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
        Return Nothing
      End Try

    Else

      Return Nothing

    End If

    ' This also refuses text such as "NaN" or "Infinity", which parses under the invariant
    ' culture.
    If Double.IsNaN(number) OrElse Double.IsInfinity(number) Then Return Nothing

    Return number

  End Function

  ''' <summary>
  ''' True for True, for text "1" or "true" in any letter case, and for any nonzero number. Text
  ''' such as "2" or "yes" gives False, while the number 2 gives True.
  ''' </summary>
  Friend Shared Function BoolOf(ByVal value As Object) As Boolean

    If value Is Nothing Then Return False
    If TypeOf value Is Boolean Then Return CBool(value)

    Dim text As String = TryCast(value, String)

    If text IsNot Nothing Then

      ' Boolean.TryParse accepts only the words true and false, so "1" is handled before it.
      If text.Trim = "1" Then Return True

      Dim parsed As Boolean
      Return Boolean.TryParse(text.Trim, parsed) AndAlso parsed
    End If

    If TypeOf value Is IConvertible Then
      Try
        ' Any nonzero value counts, so 0.5 gives True. An IConvertible that is not numeric, such
        ' as a DateTime, throws and gives False.
        Return Convert.ToDouble(value, CultureInfo.InvariantCulture) <> 0
      Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
        Return False
      End Try
    End If

    Return False

  End Function

  Friend Shared Function TextOf(ByVal value As Object) As String

    If value Is Nothing Then Return ""

    ' The invariant culture keeps 1.5 as "1.5" on every machine.
    Return Convert.ToString(value, CultureInfo.InvariantCulture)

  End Function

  ''' <summary>
  ''' Nothing for an unknown column, or for a row too short to reach the column's index. A row of
  ''' Nothing throws.
  ''' </summary>
  Friend Function ValueOf(ByVal row As Object(), ByVal column As String) As Object

    ArgumentNullException.ThrowIfNull(row, NameOf(row))

    Dim index As Integer

    If Not m_Indexes.TryGetValue(column, index) Then Return Nothing
    ' A row may hold fewer entries than the header has names.
    If index < 0 OrElse index >= row.Length Then Return Nothing

    Return row(index)

  End Function

  '-----------------------------------------------------------------------
  ' Splits one engine property answer into a table whose rows are keyed
  ' by the entry in each row's Tag column. The answer starts with
  ' "Success" or "Error"; after a "Success" its second entry holds the
  ' column names and every further entry is one row. The rows keep their
  ' answer order; rows without a Tag entry are skipped.
  '-----------------------------------------------------------------------
  Friend Shared Function FromEngine(ByVal result As Object()) As ObixServerPropertyRows

    Dim entries As New List(Of KeyValuePair(Of String, Object()))

    If result Is Nothing OrElse result.Length = 0 Then
      Throw New ObixServerEngineException("The engine gave no answer.")
    End If

    Select Case TextOf(result(0))
      Case "Error"

        Dim message As String = If(result.Length > 1, TextOf(result(1)), "")

        '-- a security refusal gives an empty table, not a failure
        If message.Contains("Invalid Security Access") Then Return New ObixServerPropertyRows(New Dictionary(Of String, Integer), entries)

        Throw New ObixServerEngineException(message)

      Case "Success"

        '-- nothing but the success itself: an empty table
        If result.Length < 2 Then Return New ObixServerPropertyRows(New Dictionary(Of String, Integer), entries)

        '-- the answer's second entry carries the column names
        Dim header As Object() = TryCast(result(1), Object())

        If header Is Nothing Then
          Throw New ObixServerEngineException("The engine's answer had no column names.")
        End If

        '-- every column by its index; a column named twice keeps its
        '-- first place
        Dim indexes As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        For i As Integer = 0 To header.Length - 1
          Dim name As String = TextOf(header(i))
          If name.Length > 0 AndAlso Not indexes.ContainsKey(name) Then indexes.Add(name, i)
        Next i

        '-- every row keyed by the entry in its Tag column
        Dim tag As Integer

        If Not indexes.TryGetValue("Tag", tag) Then
          Throw New ObixServerEngineException("The engine's answer had no Tag column.")
        End If

        Dim keyedRows As New List(Of KeyValuePair(Of String, Object()))

        ' Rows start at the third entry. Entries that are not arrays are skipped.
        For r As Integer = 2 To result.Length - 1
          Dim row As Object() = TryCast(result(r), Object())
          If row Is Nothing Then Continue For

          ' A row too short to reach the Tag column is skipped, like one with an empty Tag entry.
          Dim thing As String = TextOf(If(tag < row.Length, row(tag), Nothing))
          If thing.Length = 0 Then Continue For

          ' A tag that appears in two rows keeps both rows, in answer order.
          keyedRows.Add(New KeyValuePair(Of String, Object())(thing, row))
        Next r

        Return New ObixServerPropertyRows(indexes, keyedRows)

      Case Else

        Throw New ObixServerEngineException("The engine's answer did not start with Success or Error.")

    End Select

  End Function

#End Region

End Class
End Namespace
