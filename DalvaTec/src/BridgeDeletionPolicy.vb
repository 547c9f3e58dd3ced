' Decides which structure elements a bridge deletion removes and stops beam deletion while other
' data still relies on the beams. SelectOwnedEntities filters candidates by exact bridge id and a
' deletion scope, using the type classifiers below. RequireSingleAxis insists on exactly one
' bridge axis for that id. ValidateBeamDependencies takes that axis entity and throws if edge
' consoles, supports or road-surface layers still depend on beams. Superstructure parameters
' stored on the axis are checked first, and deck parameters only when that load fails without an
' error message.
Option Strict On
Option Explicit On

Imports System.IO
Imports Topomatic.Dwg.Entities

Friend Module BridgeDeletionPolicy
    Friend Function SelectOwnedEntities(candidates As IEnumerable(Of StructureElement), bridgeId As String, scope As BridgeDeletionScope) As List(Of StructureElement)
        Dim selected As New List(Of StructureElement)

        ' A null candidate set or a blank id returns an empty list rather than throwing, so
        ' nothing is selected.
        If candidates Is Nothing OrElse String.IsNullOrWhiteSpace(bridgeId) Then
            Return selected
        End If

        For Each data As StructureElement In candidates
            ' The id match is ordinal and case-sensitive, so "B1" and "b1" are different bridges;
            ' null entries are skipped.
            If data Is Nothing OrElse Not String.Equals(data.IdStructure, bridgeId, StringComparison.Ordinal) Then
                Continue For
            End If

            ' A scope value not listed here selects nothing for that element.
            Select Case scope
                Case BridgeDeletionScope.EntireBridge
                    selected.Add(data)
                Case BridgeDeletionScope.Beams
                    ' The Beams scope also takes beam monolith types, so anything selected under
                    ' BeamMonolith is also selected under Beams.
                    If IsBeamEntity(data.Name) OrElse IsBeamMonolithEntity(data.Name) Then selected.Add(data)
                Case BridgeDeletionScope.Supports
                    ' Transition slabs are added here because IsSupportEntity does not classify
                    ' them as supports.
                    If IsSupportEntity(data) OrElse IsTransitionSlabEntity(data.Name) Then selected.Add(data)
                Case BridgeDeletionScope.BeamMonolith
                    If IsBeamMonolithEntity(data.Name) Then selected.Add(data)
            End Select
        Next

        Return selected
    End Function

    Friend Function RequireSingleAxis(candidates As IEnumerable(Of StructureElement), bridgeId As String) As StructureElement
        ' Null candidates are treated as empty, which then fails the count check below.
        Dim axisCandidates As List(Of StructureElement) = (From data As StructureElement In If(candidates, Enumerable.Empty(Of StructureElement)())
                                                           Where data IsNot Nothing AndAlso data.Name = StructureElement.typeObject.axisBridge AndAlso String.Equals(data.IdStructure, bridgeId, StringComparison.Ordinal)).ToList()

        ' Both zero and several matching axes fail. For example, two axisBridge elements with the
        ' same id abort the deletion.
        If axisCandidates.Count <> 1 Then
            Throw New InvalidOperationException("Для удаления должна быть найдена ровно одна ось выбранного сооружения.")
        End If

        Return axisCandidates(0)
    End Function

    Friend Function IsBeamEntity(type As StructureElement.typeObject) As Boolean
        Select Case type
            Case StructureElement.typeObject.axisPillarBeams,
                 StructureElement.typeObject.axisBeam,
                 StructureElement.typeObject.counterTopBeam,
                 StructureElement.typeObject.counterBottomBeam,
                 StructureElement.typeObject.modelBeam,
                 StructureElement.typeObject.beamPlanContour
                Return True
            Case Else
                Return False
        End Select
    End Function

    Friend Function IsBeamMonolithEntity(type As StructureElement.typeObject) As Boolean
        Select Case type
            Case StructureElement.typeObject.axisSiteMonolitBeams,
                 StructureElement.typeObject.counterSiteMonolitBeamsTop,
                 StructureElement.typeObject.counterSiteMonolitBeamsBottom,
                 StructureElement.typeObject.hatchSiteMonolitBeams,
                 StructureElement.typeObject.modelSiteMonolitBeams
                Return True
            Case Else
                Return False
        End Select
    End Function

    Friend Function IsPillarMonolithEntity(type As StructureElement.typeObject) As Boolean
        Select Case type
            Case StructureElement.typeObject.axisSiteMonolitPillar,
                 StructureElement.typeObject.counterSiteMonolitPillarTop,
                 StructureElement.typeObject.counterSiteMonolitPillarBottom,
                 StructureElement.typeObject.hatchSiteMonolitPillar,
                 StructureElement.typeObject.modelSiteMonolitPillar
                Return True
            Case Else
                Return False
        End Select
    End Function

    Friend Function IsTransitionSlabEntity(type As StructureElement.typeObject) As Boolean
        Select Case type
            Case StructureElement.typeObject.axisTransitionSlabs,
                 StructureElement.typeObject.counterTransitionSlabsTop,
                 StructureElement.typeObject.counterTransitionSlabsBottom,
                 StructureElement.typeObject.modelTransitionSlabs
                Return True
            Case Else
                Return False
        End Select
    End Function

    Friend Function IsFenceEntity(type As StructureElement.typeObject) As Boolean
        ' Membership is decided by the fence type set held by BridgeFenceBuilder.
        Return BridgeFenceBuilder.FenceTypes.Contains(type)
    End Function

    ''' <summary>
    ''' axisPillar is excluded even when its class is Pillars. Any other element counts as a support
    ''' if it passes any one of four tests: Pillars class, support component for
    ''' BridgeRotationService, pillar monolith type, or cone design type.
    ''' </summary>
    Friend Function IsSupportEntity(data As StructureElement) As Boolean
        Return data IsNot Nothing AndAlso
               data.Name <> StructureElement.typeObject.axisPillar AndAlso
               (data.ClassBridgeObject = StructureElement.classBridge.Pillars OrElse
                BridgeRotationService.IsSupportComponent(data.Name) OrElse
                IsPillarMonolithEntity(data.Name) OrElse
                BridgeConeDesignBuilder.ConeDesignTypes.Contains(data.Name))
    End Function

    ''' <summary>
    ''' Null parameters mean there is no dependency. A null zone list, null zone, null layers or
    ''' undefined Support value is treated as corrupt data. The scan returns True at the first zone
    ''' that has layers resting on BeamTop, so zones after it are not validated.
    ''' </summary>
    Friend Function HasBeamTopLayerDependency(parameters As BridgeSuperstructureParameters) As Boolean
        If parameters Is Nothing Then Return False
        If parameters.ZoneLayers Is Nothing Then Throw New InvalidDataException("Параметры зон дорожной одежды повреждены.")
        For Each zone As BridgeDeckZoneParameters In parameters.ZoneLayers
            If zone Is Nothing OrElse zone.Layers Is Nothing OrElse Not [Enum].IsDefined(GetType(BridgeDeckLayerSupport), zone.Support) Then
                Throw New InvalidDataException("Параметры зон дорожной одежды повреждены.")
            End If
            If zone.Layers.Count > 0 AndAlso zone.Support = BridgeDeckLayerSupport.BeamTop Then Return True
        Next
        Return False
    End Function

    Friend Sub ValidateBeamDependencies(axisEntity As DwgEntity, candidates As IEnumerable(Of StructureElement))
        If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))
        ' The edge-console check runs first, so its error takes precedence over the support error
        ' below.
        BridgeEdgeConsoleBuilder.ValidateBeamDeletion(axisEntity, candidates, Nothing)

        ' Any support among the candidates blocks beam deletion, so supports must be deleted
        ' before beams.
        If candidates IsNot Nothing AndAlso candidates.Any(Function(data As StructureElement) IsSupportEntity(data)) Then
            Throw New InvalidOperationException("Сначала удалите опоры и омоноличивание опор выбранного сооружения.")
        End If

        Dim parameters As BridgeSuperstructureParameters = Nothing
        Dim validationError As String = Nothing
        ' When superstructure parameters load, only their BeamTop layer dependency is checked and
        ' deck parameters are ignored.
        If BridgeSuperstructureParametersStore.TryLoadFromAxis(axisEntity, parameters, validationError) Then
            If HasBeamTopLayerDependency(parameters) Then
                Throw New InvalidOperationException("Слои дорожной одежды опираются на балки. Удалите или переназначьте эти зоны перед удалением балок.")
            End If
        Else
            ' A failed load with a message is raised as an error. A failed load with a blank
            ' message falls through to the deck parameters.
            If Not String.IsNullOrWhiteSpace(validationError) Then
                Throw New InvalidOperationException(validationError)
            End If

            Dim deckParameters As BridgeDeckParameters = Nothing
            Dim deckValidationError As String = Nothing
            If BridgeDeckParametersStore.TryLoadFromAxis(axisEntity, deckParameters, deckValidationError) Then
                ' Any enabled element that is not a curb and has at least one layer counts as
                ' depending on the beams.
                If deckParameters.Elements IsNot Nothing AndAlso deckParameters.Elements.Any(Function(element As BridgeDeckElement) _
                       element IsNot Nothing AndAlso element.Enabled AndAlso element.Kind <> BridgeDeckElementKind.Curb AndAlso
                       element.Layers IsNot Nothing AndAlso element.Layers.Count > 0) Then
                    Throw New InvalidOperationException("Существующие слои дорожной одежды зависят от балок сооружения.")
                End If
            ElseIf Not String.IsNullOrWhiteSpace(deckValidationError) Then
                Throw New InvalidOperationException(deckValidationError)
            End If
        End If
    End Sub
End Module
