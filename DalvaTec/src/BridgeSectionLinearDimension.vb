''' <summary>Resolved LINEAR dimension geometry.</summary>
Friend NotInheritable Class BridgeSectionLinearDimension
    Private ReadOnly _definitionPoint As Double()

    Friend Sub New(rotationRadians As Double,
                   measurement As Double,
                   definitionPoint As Double())
        Me.RotationRadians = rotationRadians
        Me.Measurement = measurement
        ' The point is cloned on entry and again on every read, so neither the caller's array nor
        ' a returned array can change the stored definition point.
        _definitionPoint = DirectCast(definitionPoint.Clone(), Double())
    End Sub

    Public ReadOnly Property RotationRadians As Double
    Public ReadOnly Property Measurement As Double
    Public ReadOnly Property DefinitionPoint As Double()
        Get
            Return DirectCast(_definitionPoint.Clone(), Double())
        End Get
    End Property
End Class
