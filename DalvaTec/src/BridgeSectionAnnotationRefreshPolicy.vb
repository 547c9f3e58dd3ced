''' <summary>Decides how an annotation reacts to a refresh of its anchors.</summary>
Friend NotInheritable Class BridgeSectionAnnotationRefreshPolicy
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks run in a fixed precedence. A free annotation or an empty or null status list keeps
    ''' the annotation. Any Missing deletes it. Otherwise any Ambiguous or Error rolls it back, and
    ''' only all-resolved statuses update it.
    ''' </summary>
    Friend Shared Function Decide(isFree As Boolean,
                                  statuses As BridgeSectionAnchorResolutionStatus()) _
                                 As BridgeSectionAnnotationRefreshAction
        If isFree Then Return BridgeSectionAnnotationRefreshAction.Keep
        If statuses Is Nothing OrElse statuses.Length = 0 Then Return BridgeSectionAnnotationRefreshAction.Keep
        ' Missing outranks the other failures, so {Ambiguous, Missing} yields Delete.
        If statuses.Contains(BridgeSectionAnchorResolutionStatus.Missing) Then Return BridgeSectionAnnotationRefreshAction.Delete
        If statuses.Any(Function(item)
                            Return item = BridgeSectionAnchorResolutionStatus.Ambiguous OrElse
                                   item = BridgeSectionAnchorResolutionStatus.Error
                        End Function) Then Return BridgeSectionAnnotationRefreshAction.Rollback
        Return BridgeSectionAnnotationRefreshAction.Update
    End Function
End Class
