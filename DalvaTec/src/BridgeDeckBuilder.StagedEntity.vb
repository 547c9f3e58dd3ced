' Declares two private data holders nested in BridgeDeckBuilder: a settable pair of start and end
' fractions, and a read-only bundle tying a DWG entity to its structure element type, identifier,
' description and optional plan kind.
Option Strict On
Option Explicit On

Imports NetTopologySuite.Geometries
Imports System.Runtime.CompilerServices
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Dwg.Surfaces

Partial Public NotInheritable Class BridgeDeckBuilder

    Partial Private NotInheritable Class PlanBoundaryInterval
        ''' <summary>
        ''' Neither fraction is range-checked, and nothing requires StartFraction to be less than
        ''' EndFraction.
        ''' </summary>
        Public Property StartFraction As Double
        Public Property EndFraction As Double
    End Class

    ''' <summary>
    ''' Every field is ReadOnly, so it is set once in the constructor.
    ''' </summary>
    Private NotInheritable Class StagedEntity
        Public ReadOnly Entity As DwgEntity
        Public ReadOnly [Type] As StructureElement.typeObject
        Public ReadOnly IdElement As String
        Public ReadOnly Description As String
        ''' <summary>
        ''' Stays Nothing when the constructor is called without a plan kind.
        ''' </summary>
        Public ReadOnly PlanKind As BridgeDeckElementKind?

        Public Sub New(entity As DwgEntity,
                       [type] As StructureElement.typeObject,
                       idElement As String,
                       description As String,
                       Optional planKind As BridgeDeckElementKind? = Nothing)
            Me.Entity = entity
            Me.[Type] = [type]
            Me.IdElement = idElement
            Me.Description = description
            Me.PlanKind = planKind
        End Sub
    End Class

End Class
