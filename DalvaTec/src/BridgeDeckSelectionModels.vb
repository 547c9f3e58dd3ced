''' <summary>
''' Immutable choice items for picking a bridge deck subobject or structure. A null id or display
''' name becomes an empty string, and ToString returns the display name, so a list bound to these
''' items shows the name.
''' </summary>
Public NotInheritable Class BridgeDeckSubobjectChoice

    Public Sub New(id As String, displayName As String)
        Me.Id = If(id, String.Empty)
        Me.DisplayName = If(displayName, String.Empty)
    End Sub

    Public ReadOnly Property Id As String
    Public ReadOnly Property DisplayName As String

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

End Class

Public NotInheritable Class BridgeDeckStructureChoice

    Public Sub New(id As String, displayName As String, isNew As Boolean)
        ' Chains to the full constructor with no axis data.
        Me.New(id, displayName, isNew, Nothing)
    End Sub

    ''' <summary>
    ''' AxisData is stored as given and may be Nothing.
    ''' </summary>
    Public Sub New(id As String, displayName As String, isNew As Boolean, axisData As StructureElement)
        Me.Id = If(id, String.Empty)
        Me.DisplayName = If(displayName, String.Empty)
        Me.IsNew = isNew
        Me.AxisData = axisData
    End Sub

    Public ReadOnly Property Id As String
    Public ReadOnly Property DisplayName As String
    Public ReadOnly Property IsNew As Boolean
    Public ReadOnly Property AxisData As StructureElement

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

End Class
