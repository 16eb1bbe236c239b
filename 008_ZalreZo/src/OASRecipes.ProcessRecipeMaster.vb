' Moves recipe results that SetRecipeDataToReturn queues over to Recipes, then has Recipes process
' its values. Both methods lock the shared m_RecipeDataReturnedQueue, so enqueueing and the
' copy-and-clear never interleave. Each ProcessRecipeMaster pass runs ProcessRecipeConfigs first,
' and drains the queue only while m_ProcessRecipeShouldBeRunning is set.
Imports System.Collections.Concurrent

Partial Friend Class OASRecipes


    Private Shared Sub ProcessRecipeMaster(state As Object)
        Dim localArrayOfResults() As Object

        ' A call that arrives while the flag is set returns at once, and exceptions are caught
        ' before the flag is cleared.
        If m_InProcessRecipeMaster Then Exit Sub
        m_InProcessRecipeMaster = True
        OASProcess.ThreadCountProcessRecipeMaster += 1

        ' Counts from 1 to 1001: 1000 becomes 1001, and the next pass wraps to 1.
        If m_ProcessRecipeCount > 1000 Then m_ProcessRecipeCount = 1 Else m_ProcessRecipeCount += 1

        Try
            ProcessRecipeConfigs()

            If m_ProcessRecipeShouldBeRunning Then

                Dim intcount As Integer
                SyncLock m_RecipeDataReturnedQueue
                    intcount = m_RecipeDataReturnedQueue.Count
                    If intcount > 0 Then
                        ' Three queued results give indices 0 to 2.
                        ReDim localArrayOfResults(intcount - 1)
                        m_RecipeDataReturnedQueue.CopyTo(localArrayOfResults, 0)
                        ' Emptying the queue under the lock, with the copy, hands each copied result
                        ' to SetReturnedData once; the queue stays the one object locked on.
                        m_RecipeDataReturnedQueue.Clear()
                    End If
                End SyncLock
                ' Runs outside the lock, so SetRecipeDataToReturn can keep enqueueing meanwhile.
                If intcount > 0 Then
                    Recipes.SetReturnedData(localArrayOfResults)
                End If

                Recipes.ProcessValues(True)

            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessRecipeMaster: Main Exception: " & ex.Message)
        End Try

        m_InProcessRecipeMaster = False

    End Sub


    Friend Shared Sub SetRecipeDataToReturn(localArrayOfResults As Object())

        Try

            ' A Nothing array throws here and is only logged; an empty one enqueues nothing.
            Dim intcount As Integer = localArrayOfResults.GetLength(0)

            If intcount < 0 Then
                Exit Sub
            End If

            Dim i As Integer

            SyncLock m_RecipeDataReturnedQueue
                For i = 0 To intcount - 1
                    m_RecipeDataReturnedQueue.Enqueue(localArrayOfResults(i))
                Next
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SetRecipeDataToReturn: Main Exception: " & ex.Message)
        End Try

    End Sub

End Class
