' Holds one element the user can select. It stores a source reference, a group key, a group
' caption and a caption, all fixed at construction. A null reference is rejected, and each text
' goes through ContractValidation.RequiredText.
Namespace DrawingCore
''' <summary>Описывает элемент, доступный пользователю для выбора.</summary>
Public NotInheritable Class ProjectionElementChoice
    Public Sub New(reference As SourceElementReference, groupKey As String,
        groupCaption As String, caption As String)
        If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
        Me.Reference = reference
        Me.GroupKey = ContractValidation.RequiredText(groupKey, NameOf(groupKey))
        Me.GroupCaption = ContractValidation.RequiredText(groupCaption, NameOf(groupCaption))
        Me.Caption = ContractValidation.RequiredText(caption, NameOf(caption))
    End Sub

    Public ReadOnly Property Reference As SourceElementReference
    Public ReadOnly Property GroupKey As String
    Public ReadOnly Property GroupCaption As String
    Public ReadOnly Property Caption As String

    ''' <summary>
    ''' Defers to ProjectionDrawingSettings.StableReferenceEquals, so choices match references by
    ''' the same rule the settings use.
    ''' </summary>
    Friend Function MatchesReference(reference As SourceElementReference) As Boolean
        Return ProjectionDrawingSettings.StableReferenceEquals(Me.Reference, reference)
    End Function
End Class
End Namespace
