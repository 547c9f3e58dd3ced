''' <summary>Внешний и геометрически детерминированные внутренние линии плана конуса одного планового пути.</summary>
Public NotInheritable Class BridgeConePlanGeometryResult
    ''' <summary>
    ''' Only code in this assembly creates instances; the list properties cannot be replaced, so a
    ''' builder fills the pre-created lists in place.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>Единый замкнутый контур конуса в горизонтальной проекции.</summary>
    Public ReadOnly Property Outline As New List(Of BridgeConeDesignPoint)

    ''' <summary>Программно выведенные внутренние линии разбивки конуса.</summary>
    Public ReadOnly Property DetailLines As New List(Of List(Of BridgeConeDesignPoint))

    ''' <summary>Линии продольных швов мощения за ширину полки вдоль крайней бровки насыпи.</summary>
    Public ReadOnly Property ProtectionLongitudinalJointLines As New List(Of List(Of BridgeConeDesignPoint))

    ''' <summary>Линии поперечных швов мощения между линиями продольных швов.</summary>
    Public ReadOnly Property ProtectionTransverseJointLines As New List(Of List(Of BridgeConeDesignPoint))
End Class
