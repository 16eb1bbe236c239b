' Keeps the program's recipes in a dictionary keyed by name, and through it they are added,
' renamed, removed, serialized and driven. Each ProcessValues pass drains
' OASClientTags.RecipeRawValuesQueue, hands the whole batch to every recipe, then calls each
' recipe's ProcessValuesMaster. Removing a recipe shuts it down, records its
' RecipeConnInstanceGUID in RecipeConnsTurnOff_45 and RecipeConnsTurnOff_Local, and sets the
' matching turn-off flags. Most members lock colRecipes, taking the turn-off dictionaries' locks
' inside it in a fixed order. ClassRecipeVisionary holds the target arrays that
' ProcessValuesMaster compares OEM tag arrays against.
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Timers
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports SparkplugBLibrary

Imports M2Mqtt
Imports M2Mqtt.Messages

Imports Google.Protobuf
Imports Google.Protobuf.WellKnownTypes

Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization

Imports Confluent.Kafka

Imports System.Math
Imports System.Device.Gpio


''' <summary>
''' Serialization is custom: GetObjectData writes a version number, a count and one entry per
''' recipe, and the protected constructor reads the same keys back.
''' </summary>
<Serializable>
Class ClassRecipes
    Implements ISerializable

    ''' <summary>
    ''' Decides whether Oracle recipes fall into the _45 group in GetRecipeConnData; it starts
    ''' False.
    ''' </summary>
    Private UseOracle45Routines_Recipe As Boolean = False

    ''' <summary>
    ''' Maps recipe name to ClassRecipe, stored as Object and cast on use. The dictionary is also
    ''' the lock object for every access in this class except GetRecipes and GetRecipe.
    ''' </summary>
    Private colRecipes As New Dictionary(Of String, Object)
    Private m_OPCSystemsRuntimeActive As Boolean = False
    Private m_RecipesToTurnOff As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Not serialized; set by the deserializing constructor when a loaded recipe reports
    ''' UseProviderNumberBefore22 under the conditions checked there.
    ''' </summary>
    <NonSerialized> Friend LoadedWithProviderNumbersBefore22 As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Stores the flag and pushes it to every existing recipe under the lock. AddRecipe copies the
    ''' stored value into recipes added later, so all recipes hold the same setting.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive() As Boolean
        Set(ByVal value As Boolean)
            m_OPCSystemsRuntimeActive = value

            Dim objRecipe As ClassRecipe

            SyncLock colRecipes

                For Each KVP As KeyValuePair(Of String, Object) In colRecipes
                    objRecipe = KVP.Value
                    If Not (objRecipe Is Nothing) Then
                        objRecipe.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                    End If
                Next

            End SyncLock

        End Set
    End Property


#Region "Serialization"

    ''' <summary>
    ''' Reads back what GetObjectData wrote: the count and then entries Recipe0 to RecipeN-1, each
    ''' keyed by its Name. A duplicate name makes Add throw; the Catch logs it, and the entries
    ''' after it are not loaded.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        Dim NumberOfRecipes As Integer

        Dim objRecipe As ClassRecipe

        Dim intRecipeCount As Integer

        Try
            Dim intRecipesVersionNumber As Integer = info.GetInt32("RecipesVersionNumber")

            If intRecipesVersionNumber >= 1 Then

                NumberOfRecipes = info.GetInt32("RecipeCount")

                SyncLock colRecipes

                    For intRecipeCount = 0 To NumberOfRecipes - 1
                        objRecipe = info.GetValue("Recipe" + intRecipeCount.ToString("0"), GetType(ClassRecipe))
                        colRecipes.Add(objRecipe.Name, objRecipe)
                    Next

                    ' The global default flag is read first; if it is False, any one recipe with
                    ' SavedWithMongoDBNumberBefore22 set switches the whole load into that mode.
                    Dim LoadingDefaultsFromBefore22 As Boolean = ProviderNumbersBefore22.LoadingDefaultsFromBefore22

                    If LoadingDefaultsFromBefore22 = False Then

                        For Each objRecipe In colRecipes.Values
                            If objRecipe.SavedWithMongoDBNumberBefore22 = True Then
                                LoadingDefaultsFromBefore22 = True
                                Exit For
                            End If
                        Next

                    End If

                    ' In that mode, each recipe reporting UseProviderNumberBefore22 sets
                    ' LoadedWithProviderNumbersBefore22 and is logged together with the provider
                    ' it was read as.
                    If LoadingDefaultsFromBefore22 = True Then

                        For Each objRecipe In colRecipes.Values
                            If objRecipe.UseProviderNumberBefore22 Then
                                Me.LoadedWithProviderNumbersBefore22 = True
                                If m_LogErrors Then LogError("ClassRecipes: New: Recipe " & objRecipe.Name & " was saved before version 22; its database provider is read as " & objRecipe.DBProvider.ToString & ".")
                            End If
                        Next

                    End If

                End SyncLock

            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: New: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Keys are Recipe0, Recipe1 and so on in dictionary enumeration order, with the count written
    ''' first so the constructor can read them back by index; the version written is always 1.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData

        Dim objRecipe As ClassRecipe

        Dim intRecipeCount As Integer

        Try
            Dim intRecipesVersionNumber As Integer = 1

            info.AddValue("RecipesVersionNumber", intRecipesVersionNumber)

            SyncLock colRecipes

                info.AddValue("RecipeCount", colRecipes.Count)

                intRecipeCount = 0

                For Each KVP As KeyValuePair(Of String, Object) In colRecipes

                    objRecipe = KVP.Value

                    info.AddValue("Recipe" + intRecipeCount.ToString("0"), objRecipe, GetType(ClassRecipe))

                    intRecipeCount += 1

                Next

            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: GetObjectData: Main Exception: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Recipe Methods"

    Friend Function NumberOfRecipes() As Integer

        NumberOfRecipes = colRecipes.Count

    End Function

    ''' <summary>
    ''' Returns False for a blank name or for a name already present, leaving the collection
    ''' unchanged; on success the recipe takes the current runtime-active flag.
    ''' </summary>
    Public Function AddRecipe(ByRef localRecipe As ClassRecipe) As Boolean

        Dim blnReturn As Boolean

        'add a recipe to the list

        Try

            If localRecipe.Name = "" Then
                If m_LogErrors Then LogError("ClassRecipes: AddRecipe: Name is blank")
                Return False
            End If

            blnReturn = True

            'does the recipe already exist
            Try

                SyncLock colRecipes

                    If colRecipes.ContainsKey(localRecipe.Name) = False Then
                        'the name is unique - add it to the recipes list
                        colRecipes.Add(localRecipe.Name, localRecipe)
                        localRecipe.OPCSystemsRuntimeActive = m_OPCSystemsRuntimeActive
                    Else
                        'the recipe already exists in this list
                        If m_LogErrors Then LogError("ClassRecipes: AddRecipe: Recipe Already Exists: Name: " & localRecipe.Name)
                        Return False
                    End If

                End SyncLock

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassRecipes: AddRecipe: Name: " & localRecipe.Name & " Exception: " & ex.Message)
                blnReturn = False
            End Try

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: AddRecipe: Main Exception: " & ex.Message)
            Return False
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' The recipe is shut down before it is removed, and its connection GUID is queued in both
    ''' turn-off dictionaries, each added only if absent so a GUID already queued does not make Add
    ''' throw.
    ''' </summary>
    Public Function RemoveRecipe(ByVal RecipeName As String) As Boolean

        Dim blnReturn As Boolean

        If RecipeName = "" Then
            If m_LogErrors Then LogError("ClassRecipes: RemoveRecipe: Name is blank")
            Return False
        End If

        blnReturn = True

        'does the recipe exist
        Try

            Dim objRecipe As ClassRecipe
            Dim strGUID As String

            SyncLock colRecipes

                If colRecipes.ContainsKey(RecipeName) = False Then
                    If m_LogErrors Then LogError("ClassRecipes: RemoveRecipe: Recipe Does not Exists Name: " & RecipeName)
                    Return False
                End If

                objRecipe = colRecipes(RecipeName)

                objRecipe.Shutdown()

                strGUID = objRecipe.RecipeConnInstanceGUID

                colRecipes.Remove(RecipeName)

                ' Locks are taken in the order colRecipes, then the turn-off dictionary, the same
                ' order RemoveRecipes uses, so the two methods cannot wait on each other in a
                ' cycle.
                SyncLock RecipeConnsTurnOff_45
                    If RecipeConnsTurnOff_45.ContainsKey(strGUID) = False Then
                        RecipeConnsTurnOff_45.Add(strGUID, strGUID)
                    End If
                End SyncLock

                SyncLock RecipeConnsTurnOff_Local
                    If RecipeConnsTurnOff_Local.ContainsKey(strGUID) = False Then
                        RecipeConnsTurnOff_Local.Add(strGUID, strGUID)
                    End If
                End SyncLock

                ' Both flags are set even when the GUID was already queued.
                ThereIsARecipeConnToTurnOff_45 = True
                ThereIsARecipeConnToTurnOff_Local = True

            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: RemoveRecipe: Name: " & RecipeName & " Exception: " & ex.Message)
            blnReturn = False
        End Try

        Return blnReturn

    End Function

    'change name 
    Public Sub ChangeRecipeName(ByVal OldRecipeName As String, ByVal NewRecipeName As String)

        ' Expects the caller to have already renamed the recipe object. A missing old name makes
        ' the indexer throw, and the method then returns silently.
        Try

            SyncLock colRecipes

                Dim objRecipe As ClassRecipe

                Try
                    objRecipe = colRecipes(OldRecipeName)
                    If objRecipe Is Nothing Then Return
                Catch ex As Exception
                    Return
                End Try

                ' A new name already used by another recipe is refused by restoring the old name.
                ' Renaming to the same name passes this check, so the recipe is still restarted
                ' and re-keyed.
                If NewRecipeName <> OldRecipeName AndAlso colRecipes.ContainsKey(NewRecipeName) Then
                    If m_LogErrors Then LogError("ClassRecipes: ChangeRecipeName: Recipe Already Exists: Name: " & NewRecipeName)
                    ' The caller has already set the new name, so the recipe keeps its old one.
                    objRecipe.Name = OldRecipeName
                    Return
                End If

                ' Shutdown before the rename and Startup after it make the recipe start again
                ' under its new name; the dictionary entry is then moved to the new key.
                objRecipe.Shutdown()

                objRecipe.Name = NewRecipeName

                objRecipe.Startup()

                Try
                    colRecipes.Remove(OldRecipeName)
                Catch
                End Try

                Try
                    colRecipes.Add(NewRecipeName, objRecipe)
                Catch
                End Try

            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: ChangeRecipeName: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Removes as many of the named recipes as exist. A missing name or a failed shutdown makes the
    ''' result False without stopping the others. An empty array returns False at once; otherwise
    ''' the turn-off flags are set even if nothing was removed.
    ''' </summary>
    Public Function RemoveRecipes(ByVal RecipeNames As String()) As Boolean

        Try

            If RecipeNames.GetLength(0) < 1 Then Return False

            Dim strGUID As String
            Dim strName As String

            Dim blnReturn As Boolean = True

            SyncLock colRecipes
                SyncLock RecipeConnsTurnOff_45

                    SyncLock RecipeConnsTurnOff_Local

                        For Each strName In RecipeNames
                            If colRecipes.ContainsKey(strName) = False Then
                                blnReturn = False
                            Else
                                Try
                                    Dim removedRecipe As ClassRecipe = CType(colRecipes(strName), ClassRecipe)
                                    removedRecipe.Shutdown()
                                    strGUID = removedRecipe.RecipeConnInstanceGUID
                                    colRecipes.Remove(strName)
                                    If RecipeConnsTurnOff_45.ContainsKey(strGUID) = False Then
                                        RecipeConnsTurnOff_45.Add(strGUID, strGUID)
                                    End If
                                    If RecipeConnsTurnOff_Local.ContainsKey(strGUID) = False Then
                                        RecipeConnsTurnOff_Local.Add(strGUID, strGUID)
                                    End If
                                Catch
                                    blnReturn = False
                                End Try
                            End If
                        Next

                    End SyncLock

                End SyncLock
            End SyncLock

            ThereIsARecipeConnToTurnOff_45 = True
            ThereIsARecipeConnToTurnOff_Local = True

            Return blnReturn

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: RemoveRecipes: Main Exception: " & ex.Message)
            Return False
        End Try

    End Function


#End Region

#Region "Constantly Running Routines for Recipe History Channel and Condition Checks"

    ''' <summary>
    ''' Only recipes reporting NewDataAvialble are told to clear their connection data.
    ''' </summary>
    Friend Sub ClearRecipeConnData()

        Dim objRecipe As ClassRecipe

        SyncLock colRecipes
            For Each objRecipe In colRecipes.Values
                If objRecipe.NewDataAvialble Then objRecipe.ClearRecipeConnData()
            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns a flat array that alternates RecipeConnInstanceGUID with that recipe's
    ''' GetRecipeConnData, for recipes in the chosen provider group that have new data. _45 is
    ''' tested before _Local; when both are False the group is MSAccess and ODBC. Example: two
    ''' MongoDB recipes with new data and _45 True give four elements. Returns Nothing on an
    ''' exception.
    ''' </summary>
    Friend Function GetRecipeConnData(ByVal _45 As Boolean, ByVal _Local As Boolean) As Object

        Try

            Dim olstNewRecipesNameValue As New List(Of Object)

            Dim objRecipe As ClassRecipe

            SyncLock colRecipes
                For Each objRecipe In colRecipes.Values
                    Dim blnThisRecipeHasData As Boolean = False
                    If _45 = True Then
                        If (objRecipe.DBProvider = DBProviderTypes.Oracle And Me.UseOracle45Routines_Recipe = True) Or objRecipe.DBProvider = DBProviderTypes.MongoDB Or objRecipe.DBProvider = DBProviderTypes.Cassandra Or objRecipe.DBProvider = DBProviderTypes.PostgreSQL Or objRecipe.DBProvider = DBProviderTypes.MariaDB Or objRecipe.DBProvider = DBProviderTypes.SQLite Or objRecipe.DBProvider = DBProviderTypes.InfluxDB Or objRecipe.DBProvider = DBProviderTypes.Redshift Or objRecipe.DBProvider = DBProviderTypes.Firebase Then
                            blnThisRecipeHasData = True
                        End If
                    ElseIf _Local = True Then
                        If (objRecipe.DBProvider = DBProviderTypes.Oracle And Me.UseOracle45Routines_Recipe = False) Or objRecipe.DBProvider = DBProviderTypes.mySQL Or objRecipe.DBProvider = DBProviderTypes.Oracle Or objRecipe.DBProvider = DBProviderTypes.SQLServer Or objRecipe.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            blnThisRecipeHasData = True
                        End If
                    Else
                        If objRecipe.DBProvider = DBProviderTypes.MSAccess Or objRecipe.DBProvider = DBProviderTypes.ODBC Then
                            blnThisRecipeHasData = True
                        End If
                    End If

                    If (blnThisRecipeHasData = True) Then
                        If objRecipe.NewDataAvialble Then
                            olstNewRecipesNameValue.Add(objRecipe.RecipeConnInstanceGUID)
                            olstNewRecipesNameValue.Add(objRecipe.GetRecipeConnData())
                        End If
                    End If
                Next
            End SyncLock

            Return olstNewRecipesNameValue.ToArray

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: GetRecipeConnData: Main Exception: " & ex.Message)
            Return Nothing
        End Try

    End Function

#End Region

#Region "GetRecipes"

    ''' <summary>
    ''' Returns the live dictionary, not a copy; a caller that enumerates or changes it must lock it
    ''' the way the rest of this class does.
    ''' </summary>
    Public Function GetRecipes() As Dictionary(Of String, Object)
        Return colRecipes
    End Function

    ''' <summary>
    ''' The Dictionary indexer throws KeyNotFoundException for an unknown name.
    ''' </summary>
    Public Function GetRecipe(ByVal RecipeName As String) As ClassRecipe
        Return colRecipes(RecipeName)
    End Function

    ''' <summary>
    ''' Names are taken from each recipe's Name property and returned sorted; an exception gives an
    ''' empty array.
    ''' </summary>
    Public Function GetRecipeNames() As String()

        Try

            Dim objRecipe As ClassRecipe
            Dim olstRecipeNames As New List(Of String)

            SyncLock colRecipes
                For Each KVP As KeyValuePair(Of String, Object) In colRecipes
                    objRecipe = KVP.Value
                    olstRecipeNames.Add(objRecipe.Name)
                Next
            End SyncLock

            If olstRecipeNames.Count > 0 Then olstRecipeNames.Sort()

            Return olstRecipeNames.ToArray

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: GetRecipeNames: Main Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try

    End Function

#End Region

#Region "SetReturnedData"

    ''' <summary>
    ''' Expects a flat array of name and values pairs: even positions hold recipe names and odd
    ''' positions hold Object() values. Example: four elements give two pairs. Names not in the
    ''' collection are skipped.
    ''' </summary>
    Friend Sub SetReturnedData(objectValues As Object())

        Try

            If objectValues Is Nothing Then Exit Sub

            Dim Count As Integer = objectValues.GetLength(0)
            If Count < 1 Then Exit Sub

            Dim NumberOfRecipes As Integer = Count / 2

            Dim CurrentPosition As Integer = 0

            Dim i As Integer

            Dim strRecipeName As String

            Dim objValues As Object()

            SyncLock colRecipes

                For i = 0 To NumberOfRecipes - 1

                    strRecipeName = objectValues(CurrentPosition)
                    CurrentPosition += 1

                    objValues = objectValues(CurrentPosition)
                    CurrentPosition += 1

                    If colRecipes.ContainsKey(strRecipeName) = True Then
                        CType(colRecipes(strRecipeName), ClassRecipe).SetReturndData(objValues)
                    End If

                Next

            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: SetReturnedData: Main Exception: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Process Values"

    ''' <summary>
    ''' The queue is drained before the colRecipes lock is taken. Every recipe receives the same
    ''' combined batch and is not handed an empty one. Recipes are then processed one after another
    ''' under the lock, so AddRecipe, RemoveRecipe and ChangeRecipeName wait until the pass ends.
    ''' </summary>
    Friend Sub ProcessValues(AlwaysProcess As Boolean)

        Try

            Dim olstClientRawValues As New List(Of Object)
            Dim oClientRawValueArray As Object()
            While OASClientTags.RecipeRawValuesQueue.TryDequeue(oClientRawValueArray)
                olstClientRawValues.Add(oClientRawValueArray)
            End While
            Dim oClientRawValues As Object() = olstClientRawValues.ToArray

            Dim objRecipe As ClassRecipe

            SyncLock colRecipes
                For Each objRecipe In colRecipes.Values
                    If oClientRawValues.Length > 0 Then objRecipe.UpdateRawClientValues(oClientRawValues)
                    objRecipe.ProcessValuesMaster()
                Next
            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassRecipes: ProcessValues: Main Exception: " & ex.Message)
        End Try

    End Sub

#End Region

End Class

''' <summary>
''' Holds the target values for the OEM recipe checks in ProcessValuesMaster. The declared upper
''' bounds give 400, 167, 900 and 7 elements, the exact lengths the tag arrays must have, and every
''' element starts at 0.
''' </summary>
Public Class ClassRecipeVisionary

    Friend m_VisionaryScheduleExecuteID As Integer
    Friend m_VisionaryScheduleRuntime As Double

    Friend m_VisionaryMasterControlParametersArray(399) As Single
    Friend m_VisionaryFormulaDownloadArray(166) As Single
    Friend m_VisionaryPIDSettingsArray(899) As Single
    Friend m_VisionaryFallPlateDownloadArray(6) As Single

End Class
