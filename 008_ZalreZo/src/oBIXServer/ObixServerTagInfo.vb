' Holds one tag's details as the engine reports them: data type, description, read-only flag and
' enumerated flag. FromEngine hands the raw property answer to ObixServerPropertyRows.FromEngine,
' which checks Success or Error and keys each row by its Tag entry. It then reads the named
' columns of each row into one ObixServerTagInfo. The shared None dictionary stands for an answer
' with no rows.
Option Strict On
Option Infer Off

Namespace oBIXServer
Friend NotInheritable Class ObixServerTagInfo

#Region "Fields"
  Private Shared ReadOnly _Columns As String() = {"Tag", "Value - Data Type", "Value - Desc", "Value - Read Only Value", "Value - OPC Enumerated"}
  ''' <summary>
  ''' One empty, ordinal-keyed dictionary shared by every caller, so it is never filled.
  ''' </summary>
  Private Shared ReadOnly _None As IReadOnlyDictionary(Of String, ObixServerTagInfo) = New Dictionary(Of String, ObixServerTagInfo)(StringComparer.Ordinal)

#End Region

#Region "Constructors"
  Friend Sub New(ByVal dataType As String, ByVal description As String, ByVal isReadOnly As Boolean, ByVal enumerated As Boolean)

    ' Missing texts become "", so callers may read Length or compare without a null check.
    _DataType = If(dataType, "")
    _Description = If(description, "")
    _IsReadOnly = isReadOnly
    _Enumerated = enumerated

  End Sub

#End Region

#Region "Properties"
  '-----------------------------------------------------------------------
  ' Names of the engine property answer's columns, in order
  '-----------------------------------------------------------------------
  Friend Shared ReadOnly Property Columns As String()
    Get

      Return _Columns

    End Get
  End Property

  Friend ReadOnly Property DataType As String
    Get

      Return _DataType

    End Get
  End Property

  Friend ReadOnly Property Description As String
    Get

      Return _Description

    End Get
  End Property

  Friend ReadOnly Property IsReadOnly As Boolean
    Get

      Return _IsReadOnly

    End Get
  End Property

  Friend ReadOnly Property Enumerated As Boolean
    Get

      Return _Enumerated

    End Get
  End Property

  Friend Shared ReadOnly Property None As IReadOnlyDictionary(Of String, ObixServerTagInfo)
    Get

      Return _None

    End Get
  End Property

  Private ReadOnly _DataType As String
  Private ReadOnly _Description As String
  Private ReadOnly _IsReadOnly As Boolean
  Private ReadOnly _Enumerated As Boolean

#End Region

#Region "Functions"
  '-----------------------------------------------------------------------
  ' Takes the engine's property answer apart into every tag's details,
  ' keyed by the tag's full name:
  '
  ' Value - Data Type       - the tag's data type
  ' Value - Desc            - the tag's description
  ' Value - Read Only Value - whether the tag is read-only
  ' Value - OPC Enumerated  - whether the tag is enumerated
  '-----------------------------------------------------------------------
  Friend Shared Function FromEngine(ByVal result As Object()) As IReadOnlyDictionary(Of String, ObixServerTagInfo)

    Dim rows As ObixServerPropertyRows = ObixServerPropertyRows.FromEngine(result)

    ' An empty answer comes either from a security refusal or from a Success with no rows. Both
    ' give None rather than a new dictionary.
    If rows.Rows.Count = 0 Then Return None

    Dim tags As New Dictionary(Of String, ObixServerTagInfo)(StringComparer.Ordinal)

    For Each row As KeyValuePair(Of String, Object()) In rows.Rows

      Dim properties As Object() = row.Value

      ' A missing column makes ValueOf return Nothing, which gives "" or False. For example, a
      ' read-only entry of "1", "True" or 2 gives True, while "0", "no" or Nothing gives False. A
      ' Tag that occurs twice keeps its later row.
      tags(row.Key) = New ObixServerTagInfo(ObixServerPropertyRows.TextOf(rows.ValueOf(properties, "Value - Data Type")),
                                            ObixServerPropertyRows.TextOf(rows.ValueOf(properties, "Value - Desc")),
                                            ObixServerPropertyRows.BoolOf(rows.ValueOf(properties, "Value - Read Only Value")),
                                            ObixServerPropertyRows.BoolOf(rows.ValueOf(properties, "Value - OPC Enumerated")))

    Next row

    Return tags

  End Function

#End Region

End Class
End Namespace
