' Two data holders: one pairs two associative anchors, the other stores an annotation's points,
' text and leader points as 2D vectors.
Option Strict On
Option Explicit On

Imports Topomatic.Cad.Foundation

''' <summary>
''' Pairing entre deux ancres associatives.
''' </summary>
Friend NotInheritable Class BridgeSectionAnnotationBinding
    Friend Property First As BridgeSectionAssociativeAnchor
    Friend Property Second As BridgeSectionAssociativeAnchor
End Class

''' <summary>
''' Snapshot d'une annotation.
''' </summary>
Friend NotInheritable Class BridgeSectionAnnotationSnapshot
    Friend Property First As Vector2D
    Friend Property Second As Vector2D
    Friend Property Definition As Vector2D
    Friend Property TextDefinition As Vector2D
    Friend Property Position As Vector2D
    Friend Property Content As String
    ''' <summary>
    ''' Only the reference is read-only: the list is created with each snapshot, and callers fill it
    ''' in place.
    ''' </summary>
    Friend ReadOnly Property LeaderPoints As New List(Of Vector2D)
End Class
