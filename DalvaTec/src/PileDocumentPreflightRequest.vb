' Plain mutable holder with no logic, bundling a number, a layout, an array of piles, a requested
' construction document and a template directory path.
Imports Topomatic.Visualization.Constructions

Friend Class PileDocumentPreflightRequest
    Public Property Number As Integer
    Public Property Layout As PileLayoutDefinition
    Public Property Piles As PilePillar()
    Public Property Requested As ConstructionDocument
    Public Property TemplateDirectory As String
End Class
