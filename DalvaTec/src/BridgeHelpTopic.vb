''' <summary>
''' מייצג צומת בפורמת עץ של בלוקי עזרה, יכול להכיל ילדים.
''' </summary>

Public NotInheritable Class BridgeHelpTopic

    Public Property Id As String
    Public Property Title As String
    Public Property Text As String
    Public Property IconName As String
    Public Property TargetId As String
    ''' <summary>
    ''' Created in the constructor and never replaced, so it is never Nothing; callers add to it.
    ''' </summary>
    Public ReadOnly Property Children As List(Of BridgeHelpTopic)

    Public Sub New()
        Children = New List(Of BridgeHelpTopic)()
    End Sub

End Class
