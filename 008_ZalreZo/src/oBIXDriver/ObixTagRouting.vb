Namespace oBIXDriver

    ''' <summary>
    ''' Routes link requests between oBIX tags and the driver interface.
    ''' Tags that may be linked are returned; all others receive one
    ''' bad-quality update immediately.
    ''' </summary>
    Friend NotInheritable Class ObixTagRouting

        ''' <summary>
        ''' Only shared members, so no instances are created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Decide whether each inbound tag should be linked or have one
        ''' bad-quality stamp delivered immediately.  The returned list
        ''' contains only the tags ready to be linked.
        ''' </summary>
        Friend Shared Function Route(tags As IEnumerable(Of ClassDriverInterfaceTagAndDelegate),
                                     mayConnect As Boolean,
                                     badStampTime As Date) As List(Of ClassDriverInterfaceTagAndDelegate)
            Dim linkable As New List(Of ClassDriverInterfaceTagAndDelegate)
            For Each tag In tags
                ' Both conditions must hold. A tag that is not sourced from oBIX gets the
                ' bad-quality update even when connecting is allowed.
                If mayConnect AndAlso tag.DataSource = ClassParameter.ParameterSourceType.oBIX Then
                    ' We are allowed to connect and the tag is sourced from an
                    ' oBIX server.
                    linkable.Add(tag)
                ElseIf tag.DelegateForValueUpdate IsNot Nothing Then
                    ' We cannot link right now; deliver a bad-quality update
                    ' without a value.
                    Try
                        ' Every rejected tag gets the same timestamp, the one the caller passes
                        ' in.
                        tag.DelegateForValueUpdate(Nothing, badStampTime, False, False)
                    Catch
                        ' A misbehaving callback must not stop the driver interface
                    End Try
                End If
            Next
            ' Empty input gives an empty list, never Nothing.
            Return linkable
        End Function

    End Class

End Namespace
