' Holds the data passed between a custom beam dialog and its host: a draft with a deep-copyable
' section definition, result objects for opening and saving, and injectable delegates for opening,
' saving and creating a preview. Clone copies the definition station by station and ring by ring,
' so changing a copy does not alter the original's lists or points.
Imports System

Public NotInheritable Class BridgeCustomBeamDraft

    Public Property Definition As BridgeCustomBeamDefinition

    Public Property Length As Double

    Public Property AlbumName As String

    Public Property Model As String

    Public Property A As Double

    Public Property B As Double

    ''' <summary>
    ''' Scalar values are copied; the definition goes through CloneDefinition, which rebuilds its
    ''' lists and points.
    ''' </summary>
    Public Function Clone() As BridgeCustomBeamDraft
        Return New BridgeCustomBeamDraft() With {
            .Definition = CloneDefinition(Definition),
            .Length = Length,
            .AlbumName = AlbumName,
            .Model = Model,
            .A = A,
            .B = B
        }
    End Function

    Private Shared Function CloneDefinition(source As BridgeCustomBeamDefinition) As BridgeCustomBeamDefinition
        If source Is Nothing Then
            Return Nothing
        End If

        Dim clone As New BridgeCustomBeamDefinition() With {
            .Version = source.Version
        }

        ' Set explicitly so a Nothing station list stays Nothing in the copy, not any list the new
        ' definition starts with.
        If source.Stations Is Nothing Then
            clone.Stations = Nothing
            Return clone
        End If

        For Each sourceStation As BridgeCustomBeamStation In source.Stations
            ' Null stations are kept as Nothing at the same index, so station positions line up
            ' with the source.
            If sourceStation Is Nothing Then
                clone.Stations.Add(Nothing)
                Continue For
            End If

            Dim cloneStation As New BridgeCustomBeamStation() With {
                .Position = sourceStation.Position
            }
            cloneStation.Outer = CloneRing(sourceStation.Outer)

            ' Each hole ring goes through CloneRing, and a Nothing hole list stays Nothing.
            If sourceStation.Holes Is Nothing Then
                cloneStation.Holes = Nothing
            Else
                cloneStation.Holes = New Collections.Generic.List(Of Collections.Generic.List(Of BridgeCustomBeamPoint))()
                For Each sourceHole In sourceStation.Holes
                    cloneStation.Holes.Add(CloneRing(sourceHole))
                Next
            End If

            clone.Stations.Add(cloneStation)
        Next

        Return clone
    End Function

    Private Shared Function CloneRing(source As Collections.Generic.List(Of BridgeCustomBeamPoint)
                                     ) As Collections.Generic.List(Of BridgeCustomBeamPoint)
        If source Is Nothing Then
            Return Nothing
        End If

        Dim clone As New Collections.Generic.List(Of BridgeCustomBeamPoint)(source.Count)
        For Each point As BridgeCustomBeamPoint In source
            ' Points are rebuilt from Y and Z; a null point stays Nothing in its slot.
            clone.Add(If(point Is Nothing, Nothing, New BridgeCustomBeamPoint(point.Y, point.Z)))
        Next
        Return clone
    End Function
End Class

Public NotInheritable Class BridgeCustomBeamOpenResult

    Public Property Status As BridgeCustomBeamDraftStatus

    Public Property Draft As BridgeCustomBeamDraft

    Public Property Identity As String

    Public Property ErrorMessage As String
End Class

Public NotInheritable Class BridgeCustomBeamSaveResult

    Public Property Status As BridgeCustomBeamDraftStatus

    Public Property Draft As BridgeCustomBeamDraft

    Public Property Identity As String

    Public Property ErrorMessage As String
End Class

Public NotInheritable Class BridgeCustomBeamDialogServices

    ''' <summary>
    ''' Delegates are supplied by the host, so the dialog can open, save and preview without knowing
    ''' how storage or rendering works.
    ''' </summary>
    Public Property OpenDraft As Func(Of BridgeCustomBeamOpenResult)

    Public Property SaveDraft As Func(Of BridgeCustomBeamDraft, BridgeCustomBeamSaveMode, BridgeCustomBeamSaveResult)

    Public Property PreviewFactory As Func(Of IBridgeCustomBeamPreview)
End Class
