' Builds, for one bridge support, the set of drawing elements a relayout is expected to produce,
' and then uses that set to decide which drawing entities to keep or remove after a rebuild. The
' Build*Plan functions walk the support's components, register each component number as an owner,
' require the element types whose geometry is computed, and pass a message to Invalidate whenever
' data is missing or inconsistent. Pile checks also test, with NetTopologySuite geometry, that
' each pile head fits inside its base. CreateWorkingDictionary, TrySelectObsolete and Reconcile
' then match elements through keys parsed from their JSON KeyParameter, and each of them refuses
' to run on an invalid plan.
Imports Topomatic.Cad.Foundation
Imports Newtonsoft.Json.Linq

''' <summary>
''' Holds only Shared members. The private constructor keeps it from being instantiated, so every
''' call goes through the class name and keeps no state between calls apart from the shared geometry
''' factory.
''' </summary>
Friend NotInheritable Class SupportRelayoutReconciler

    ''' <summary>
    ''' Chooses which component classes a plan owns. IsOwnedClass gives Last the NozzlePillar,
    ''' CabinetWallPillar, hand and postcard classes and gives Middle the RigelPillar class.
    ''' SubFermenters, racks, grillage, preparation and piles are owned under either kind.
    ''' </summary>
    Friend Enum SupportKind
        Last = 0
        Middle = 1
    End Enum

    ''' <summary>
    ''' Slack in drawing units used by every containment and on-axis test below. For example, a
    ''' drilled pile of radius 0.5 whose center lies 0.3 from the center of a circular base of
    ''' radius 0.8 passes, because 0.3 + 0.5 = 0.8 &lt;= 0.8 + 0.001.
    ''' </summary>
    Private Const PileFootprintTolerance As Double = 0.001
    ''' <summary>
    ''' Single shared factory with the default floating precision model. It builds every ring, point
    ''' and polygon that the footprint and containment helpers compare, so all of those comparisons
    ''' happen in one precision model.
    ''' </summary>
    Private Shared ReadOnly FootprintFactory As New NetTopologySuite.Geometries.GeometryFactory()

    ''' <summary>
    ''' A pile base is either a circle (CircleCenter and CircleRadius) or a polygon, and the
    ''' constructor used decides which fields are set. Every containment helper tests CircleCenter
    ''' first and only falls back to Polygon when the center is Nothing.
    ''' </summary>
    Private NotInheritable Class PileBaseFootprint
        Friend ReadOnly CircleCenter As NetTopologySuite.Geometries.Coordinate
        Friend ReadOnly CircleRadius As Double
        Friend ReadOnly Polygon As NetTopologySuite.Geometries.Polygon

        Friend Sub New(ByVal center As NetTopologySuite.Geometries.Coordinate, ByVal radius As Double)
            Me.CircleCenter = center
            Me.CircleRadius = radius
        End Sub

        Friend Sub New(ByVal polygon As NetTopologySuite.Geometries.Polygon)
            Me.Polygon = polygon
        End Sub
    End Class

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Collects the required elements of a Last support. The six null checks come first so that
    ''' every missing component adds its own message. The blocks that follow skip Nothing values and
    ''' require element types only for components whose computed points pass the model checks.
    ''' Racks, grillage and preparation are added only when the Pillar flags say they are present.
    ''' The piles are always handed to AddPiles, with the nozzle as the fallback base and no rigel.
    ''' </summary>
    Friend Shared Function BuildLastPlan(ByVal bridgeId As String, ByVal numberPillar As Integer, ByVal userPillar As Pillar, ByVal userNozzle As NozzlePillar, ByVal arraySubFerment() As SubFermenters, ByVal userCabinetWall As CabinetWallPillar, ByVal userLeftHand As HandPillar, ByVal userRightHand As HandPillar, ByVal userLeftPostcard As PostcardPillar, ByVal userRightPostcard As PostcardPillar, ByVal arrayRacks() As RackPillar, ByVal userGrillage As GrillagePillar, ByVal userPreparation As PreparationPillar, ByVal arrayPiles() As PilePillar) As SupportRelayoutPlan
        Dim plan = New SupportRelayoutPlan(bridgeId, numberPillar)
        If userNozzle Is Nothing Then
            plan.Invalidate("Не заданы характеристики насадки.")
        End If
        If userCabinetWall Is Nothing Then
            plan.Invalidate("Не заданы характеристики шкафной стенки.")
        End If
        If userLeftHand Is Nothing Then
            plan.Invalidate("Не заданы характеристики левого откосного крыла.")
        End If
        If userRightHand Is Nothing Then
            plan.Invalidate("Не заданы характеристики правого откосного крыла.")
        End If
        If userLeftPostcard Is Nothing Then
            plan.Invalidate("Не заданы характеристики левого обратного открылка.")
        End If
        If userRightPostcard Is Nothing Then
            plan.Invalidate("Не заданы характеристики правого обратного открылка.")
        End If

        ' Only a present nozzle reaches this point. Its number is registered as an owner before
        ' the pillar-number check, so a nozzle that names another pillar still adds its number to
        ' the plan's owners while invalidating the plan.
        If userNozzle IsNot Nothing Then
            plan.IncludeOwner(userNozzle.Number)
            If userNozzle.NumberPillar <> plan.NumberPillar Then
                plan.Invalidate("Насадка относится к другой опоре.")
            ElseIf HasPrimaryModel(userNozzle._elementBridgePoint) Then
                RequireScalar(plan, StructureElement.classStructure.NozzlePillar, userNozzle.Number,
                              StructureElement.typeObject.axisNozzle,
                              StructureElement.typeObject.contourNozzleTop,
                              StructureElement.typeObject.contourNozzleBottom,
                              StructureElement.typeObject.modelNozzle)
                ' The optional contours are required only when both named point codes exist with
                ' nonzero X and Y. If middlePt1 is present but middlePt2 is not, no cabinet-wall
                ' contour is expected, so an owned contour of that type found after the build is
                ' classed obsolete.
                If HasDrawableCodes(userNozzle._elementBridgePoint, "middlePt1", "middlePt2") Then
                    plan.Require(StructureElement.classStructure.NozzlePillar,
                                 StructureElement.typeObject.contourNozzleCabinetWall, userNozzle.Number, 0, 0)
                End If
                If HasDrawableCodes(userNozzle._elementBridgePoint, "leftConsol1", "rightConsol1") Then
                    plan.Require(StructureElement.classStructure.NozzlePillar,
                                 StructureElement.typeObject.contourNozzleLeftConsole, userNozzle.Number, 0, 0)
                End If
                If HasDrawableCodes(userNozzle._elementBridgePoint, "leftConsol2", "rightConsol2") Then
                    plan.Require(StructureElement.classStructure.NozzlePillar,
                                 StructureElement.typeObject.contourNozzleRightConsole, userNozzle.Number, 0, 0)
                End If
            Else
                plan.Invalidate("Не рассчитана геометрия насадки.")
            End If
        End If

        ' A Nothing array adds nothing here. A Nothing entry inside the array invalidates the
        ' plan, while the other entries are still processed.
        AddSubFermenters(plan, arraySubFerment)

        If userCabinetWall IsNot Nothing Then
            plan.IncludeOwner(userCabinetWall.Number)
            If userCabinetWall.NumberPillar <> plan.NumberPillar Then
                plan.Invalidate("Шкафная стенка относится к другой опоре.")
            ElseIf HasPrimaryModel(userCabinetWall._elementBridgePoint) Then
                RequireScalar(plan, StructureElement.classStructure.CabinetWallPillar, userCabinetWall.Number,
                              StructureElement.typeObject.axisCabinetWall,
                              StructureElement.typeObject.contourCabinetWallTop,
                              StructureElement.typeObject.contourCabinetWallBottom,
                              StructureElement.typeObject.modelCabinetWall)
                ' The plate elements depend on the secondary model. A complete secondary model
                ' requires the plate contours and model, and the plate line is added only when the
                ' secondary points also carry drawable middlePt1 and middlePt2 codes.
                If HasSecondaryModel(userCabinetWall._elementBridgePoint) Then
                    plan.Require(StructureElement.classStructure.CabinetWallPillar,
                                 StructureElement.typeObject.contourCabinetWallPlateTop, userCabinetWall.Number, 0, 0)
                    plan.Require(StructureElement.classStructure.CabinetWallPillar,
                                 StructureElement.typeObject.contourCabinetWallPlateBottom, userCabinetWall.Number, 0, 0)
                    plan.Require(StructureElement.classStructure.CabinetWallPillar,
                                 StructureElement.typeObject.modelCabinetWallPlate, userCabinetWall.Number, 0, 0)
                    If HasDrawableSecondaryCodes(userCabinetWall._elementBridgePoint, "middlePt1", "middlePt2") Then
                        plan.Require(StructureElement.classStructure.CabinetWallPillar,
                                     StructureElement.typeObject.lineCabinetWallPlate, userCabinetWall.Number, 0, 0)
                    End If
                ElseIf userCabinetWall.WidthPl > 0 Then
                    plan.Invalidate("Не рассчитана геометрия зуба шкафной стенки.")
                End If
            Else
                plan.Invalidate("Не рассчитана геометрия шкафной стенки.")
            End If
        End If

        ' AddHand and AddPostcard return at once on Nothing, so a missing hand or postcard is
        ' reported only by the messages from the null checks above.
        AddHand(plan, userLeftHand)
        AddHand(plan, userRightHand)
        AddPostcard(plan, userLeftPostcard)
        AddPostcard(plan, userRightPostcard)
        ' When userPillar is Nothing, none of the racks, grillage or preparation are added, and no
        ' message records their absence.
        If userPillar IsNot Nothing AndAlso userPillar.PresenceRacks Then
            AddRacks(plan, arrayRacks)
        End If
        If userPillar IsNot Nothing AndAlso userPillar.PresencGrillage Then
            AddGrillage(plan, userGrillage)
        End If
        If userPillar IsNot Nothing AndAlso userPillar.PresencPreparation Then
            AddPreparation(plan, userPreparation)
        End If
        ' Piles go in whether or not racks or grillage were added. AddPiles returns at once on a
        ' Nothing array, which is what the preview path passes when no pile layout is requested.
        AddPiles(plan, arrayPiles, userPillar, arrayRacks, userGrillage, userNozzle, Nothing)
        Return plan
    End Function

    ''' <summary>
    ''' Middle-support version of BuildLastPlan. A single rigel takes the place of the nozzle,
    ''' cabinet wall, hands and postcards. The rest of the flow matches BuildLastPlan: register the
    ''' owner, check the pillar number, require the types that have computed geometry, then add the
    ''' foundation parts and the piles.
    ''' </summary>
    Friend Shared Function BuildMiddlePlan(ByVal bridgeId As String, ByVal numberPillar As Integer, ByVal userPillar As Pillar, ByVal userRigel As RigelPillar, ByVal arraySubFerment() As SubFermenters, ByVal arrayRacks() As RackPillar, ByVal userGrillage As GrillagePillar, ByVal userPreparation As PreparationPillar, ByVal arrayPiles() As PilePillar) As SupportRelayoutPlan
        Dim plan = New SupportRelayoutPlan(bridgeId, numberPillar)
        If userRigel Is Nothing Then
            plan.Invalidate("Не заданы характеристики ригеля.")
        End If

        If userRigel IsNot Nothing Then
            plan.IncludeOwner(userRigel.Number)
            If userRigel.NumberPillar <> plan.NumberPillar Then
                plan.Invalidate("Ригель относится к другой опоре.")
            ElseIf HasPrimaryModel(userRigel._elementBridgePoint) Then
                RequireScalar(plan, StructureElement.classStructure.RigelPillar, userRigel.Number,
                              StructureElement.typeObject.axisRigel,
                              StructureElement.typeObject.counterRigelTop,
                              StructureElement.typeObject.counterRigelBottom,
                              StructureElement.typeObject.modelRigel)
                If HasDrawableCodes(userRigel._elementBridgePoint, "middlePt1", "middlePt2") Then
                    plan.Require(StructureElement.classStructure.RigelPillar,
                                 StructureElement.typeObject.contourRigelCenter, userRigel.Number, 0, 0)
                End If
                If HasDrawableCodes(userRigel._elementBridgePoint, "leftConsol1", "rightConsol1") Then
                    ' The consoles reuse the contourNozzle console types under the RigelPillar
                    ' class. IsOwnedObjectType accepts that pairing for RigelPillar, so keys
                    ' parsed from the rebuilt elements can match these requirements.
                    plan.Require(StructureElement.classStructure.RigelPillar,
                                 StructureElement.typeObject.contourNozzleLeftConsole, userRigel.Number, 0, 0)
                End If
                If HasDrawableCodes(userRigel._elementBridgePoint, "leftConsol2", "rightConsol2") Then
                    plan.Require(StructureElement.classStructure.RigelPillar,
                                 StructureElement.typeObject.contourNozzleRightConsole, userRigel.Number, 0, 0)
                End If
            Else
                plan.Invalidate("Не рассчитана геометрия ригеля.")
            End If
        End If

        AddSubFermenters(plan, arraySubFerment)

        If userPillar IsNot Nothing AndAlso userPillar.PresenceRacks Then
            AddRacks(plan, arrayRacks)
        End If
        If userPillar IsNot Nothing AndAlso userPillar.PresencGrillage Then
            AddGrillage(plan, userGrillage)
        End If
        If userPillar IsNot Nothing AndAlso userPillar.PresencPreparation Then
            AddPreparation(plan, userPreparation)
        End If
        ' The rigel, not the nozzle, is offered to ResolvePileBase as the fallback base for piles.
        AddPiles(plan, arrayPiles, userPillar, arrayRacks, userGrillage, Nothing, userRigel)
        Return plan
    End Function

    ''' <summary>
    ''' Returns True when piles are to be placed in racks or either grillage diagram has visible
    ''' text. For example, (False, "", "   ") gives False, because whitespace-only diagrams count as
    ''' empty.
    ''' </summary>
    Friend Shared Function HasRequestedPileLayout(ByVal pileInRack As Boolean, ByVal rowDiagram As String, ByVal columnDiagram As String) As Boolean
        Return pileInRack OrElse
               Not String.IsNullOrWhiteSpace(rowDiagram) OrElse
               Not String.IsNullOrWhiteSpace(columnDiagram)
    End Function

    ''' <summary>
    ''' Decides which pile array a preview plan sees. A version-1 layout in ByIntervals or
    ''' UnderRacks mode, or in Legacy mode with an explicit plan reference, needs a non-empty array
    ''' and otherwise throws. With no layout, or in Legacy mode without a reference, the array is
    ''' returned only when HasRequestedPileLayout agrees. Otherwise the result is Nothing, which
    ''' makes AddPiles add no piles.
    ''' </summary>
    Friend Shared Function EffectivePiles(ByVal userPillar As Pillar,
                                          ByVal userGrillage As GrillagePillar,
                                          ByVal arrayPiles() As PilePillar) As PilePillar()
        If userPillar IsNot Nothing AndAlso userPillar.PileLayout IsNot Nothing Then
            Dim layout = userPillar.PileLayout
            ' Any layout version other than 1 throws here instead of being read with version-1
            ' rules.
            If layout.Version <> 1 Then
                Throw New InvalidOperationException("Версия схемы свай не поддерживается.")
            End If
            Select Case layout.Mode
                Case PileLayoutMode.Legacy
                    ' Legacy mode without ExplicitPlanReference leaves the Select without
                    ' returning and falls through to the diagram-based decision below.
                    If layout.ExplicitPlanReference.HasValue Then
                        If arrayPiles Is Nothing OrElse arrayPiles.Length = 0 Then
                            Throw New InvalidOperationException("Для активной схемы размещения не задано ни одной сваи.")
                        End If
                        Return arrayPiles
                    End If
                Case PileLayoutMode.ByIntervals, PileLayoutMode.UnderRacks
                    If arrayPiles Is Nothing OrElse arrayPiles.Length = 0 Then
                        Throw New InvalidOperationException("Для активной схемы размещения не задано ни одной сваи.")
                    End If
                    Return arrayPiles
                Case Else
                    Throw New InvalidOperationException("Неизвестный режим размещения свай.")
            End Select
        End If
        Dim rowDiagram As String = Nothing
        Dim columnDiagram As String = Nothing
        If userGrillage IsNot Nothing Then
            rowDiagram = userGrillage.PileRowsFieldDiagram
            columnDiagram = userGrillage.PileColumnFieldDiagram
        End If
        ' For example, with PileInRack False and both diagrams blank, the result is Nothing even
        ' when arrayPiles holds piles. A non-blank row diagram alone is enough to pass the array
        ' through.
        If Not HasRequestedPileLayout(userPillar IsNot Nothing AndAlso userPillar.PileInRack, rowDiagram, columnDiagram) Then
            Return Nothing
        End If
        Return arrayPiles
    End Function

    ''' <summary>
    ''' Filters the piles through EffectivePiles and then delegates to BuildMiddlePlan. Exceptions
    ''' thrown by EffectivePiles for an unsupported version, an unknown mode or an empty required
    ''' array reach the caller, and no plan is returned.
    ''' </summary>
    Friend Shared Function BuildMiddlePreviewPlan(ByVal bridgeId As String,
                                                  ByVal numberPillar As Integer,
                                                  ByVal userPillar As Pillar,
                                                  ByVal userRigel As RigelPillar,
                                                  ByVal arraySubFerment() As SubFermenters,
                                                  ByVal arrayRacks() As RackPillar,
                                                  ByVal userGrillage As GrillagePillar,
                                                  ByVal userPreparation As PreparationPillar,
                                                  ByVal arrayPiles() As PilePillar) As SupportRelayoutPlan
        Dim piles = EffectivePiles(userPillar, userGrillage, arrayPiles)
        Return BuildMiddlePlan(bridgeId, numberPillar, userPillar, userRigel, arraySubFerment, arrayRacks,
                               userGrillage, userPreparation, piles)
    End Function

    ''' <summary>
    ''' Builds a plan that only lists owners and makes no Require calls. Passing such a plan to
    ''' TrySelectObsolete with these owners lets it pick out their owned elements without demanding
    ''' any of them after the build.
    ''' </summary>
    Friend Shared Function BuildRetirementPlan(ByVal bridgeId As String, ByVal numberPillar As Integer, ByVal owners As IEnumerable(Of Integer)) As SupportRelayoutPlan
        Dim plan = New SupportRelayoutPlan(bridgeId, numberPillar)
        If owners IsNot Nothing Then
            ' Owners of zero or less and repeats are skipped. For example, owners {3, 0, 3, -1, 5}
            ' lead to IncludeOwner(3) and IncludeOwner(5) only.
            For Each value In owners.Where(Function(item) item > 0).Distinct()
                plan.IncludeOwner(value)
            Next
        End If
        Return plan
    End Function

    ''' <summary>
    ''' Same as BuildLastPlan with the piles filtered through EffectivePiles, plus one extra check:
    ''' racks need a foundation. pileInRack is read before the plan is built, and a Nothing
    ''' userPillar counts as False.
    ''' </summary>
    Friend Shared Function BuildLastPreviewPlan(ByVal bridgeId As String, ByVal numberPillar As Integer, ByVal userPillar As Pillar, ByVal userNozzle As NozzlePillar, ByVal arraySubFerment() As SubFermenters, ByVal userCabinetWall As CabinetWallPillar, ByVal userLeftHand As HandPillar, ByVal userRightHand As HandPillar, ByVal userLeftPostcard As PostcardPillar, ByVal userRightPostcard As PostcardPillar, ByVal arrayRacks() As RackPillar, ByVal userGrillage As GrillagePillar, ByVal userPreparation As PreparationPillar, ByVal arrayPiles() As PilePillar) As SupportRelayoutPlan
        Dim pileInRack = userPillar IsNot Nothing AndAlso userPillar.PileInRack
        Dim piles = EffectivePiles(userPillar, userGrillage, arrayPiles)
        Dim item = BuildLastPlan(bridgeId, numberPillar, userPillar, userNozzle, arraySubFerment, userCabinetWall, userLeftHand, userRightHand, userLeftPostcard, userRightPostcard, arrayRacks, userGrillage, userPreparation, piles)
        ' Mirrors the conditions under which EffectivePiles requires a pile array, so
        ' hasPreviewPile is True exactly when a version-1 layout supplies piles.
        Dim hasPreviewPile = userPillar IsNot Nothing AndAlso
                             userPillar.PileLayout IsNot Nothing AndAlso
                             userPillar.PileLayout.Version = 1 AndAlso
                             (userPillar.PileLayout.ExplicitPlanReference.HasValue OrElse
                              userPillar.PileLayout.Mode = PileLayoutMode.ByIntervals OrElse
                              userPillar.PileLayout.Mode = PileLayoutMode.UnderRacks)
        ' Racks with no grillage, no piles set in racks and no version-1 pile layout have nothing
        ' under them. For example, PresenceRacks True, PresencGrillage False, PileInRack False and
        ' PileLayout Nothing invalidate the plan.
        If userPillar IsNot Nothing AndAlso userPillar.PresenceRacks AndAlso
           Not userPillar.PresencGrillage AndAlso
           Not pileInRack AndAlso Not hasPreviewPile Then
            item.Invalidate("Для стоек не задано основание: включите ростверк или установку свай в стойки.")
        End If
        Return item
    End Function

    ''' <summary>
    ''' Copies the source dictionary, keeping every key even when its list is Nothing or empty.
    ''' Elements owned by the plan are kept only once per key, with the first one met winning, while
    ''' elements the plan does not own are all copied, duplicates included. An invalid plan throws
    ''' before the source is examined, so even a Nothing source is refused when the plan is invalid.
    ''' </summary>
    Friend Shared Function CreateWorkingDictionary(ByVal source As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), ByVal plan As SupportRelayoutPlan, ByVal kind As SupportKind) As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
        Dim result = New Dictionary(Of StructureElement.typeObject, List(Of StructureElement))()
        If plan Is Nothing OrElse Not plan.IsValid Then
            Throw New InvalidOperationException(If(plan Is Nothing, "План повторной раскладки не задан.", plan.Failure))
        End If
        If source Is Nothing Then Return result

        ' The set of keys seen spans all buckets of the source, so a key already taken from one
        ' list also drops a same-key element found in a later list.
        Dim added = New HashSet(Of SupportRelayoutElementKey)()
        For Each item In source
            Dim collection = New List(Of StructureElement)()
            If item.Value IsNot Nothing Then
                For Each element In item.Value
                    Dim key As SupportRelayoutElementKey = Nothing
                    If IsOwnedByPlan(element, plan, kind, key) Then
                        If added.Add(key) Then
                            collection.Add(element)
                        End If
                    Else
                        collection.Add(element)
                    End If
                Next
            End If
            result.Add(item.Key, collection)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Chooses which rebuilt elements to discard. Owned elements from before the build give one
    ''' entity and one IdElement per key. Owned elements from after the build are grouped by key.
    ''' The call fails if any expected key has no rebuilt element with an entity. Otherwise every
    ''' owned key the plan does not expect loses all its elements, and every expected key keeps
    ''' exactly one element and loses the rest.
    ''' </summary>
    Friend Shared Function TrySelectObsolete(ByVal beforeElements As IEnumerable(Of StructureElement), ByVal afterElements As IEnumerable(Of StructureElement), ByVal plan As SupportRelayoutPlan, ByVal kind As SupportKind, ByRef obsolete As List(Of StructureElement), ByRef failure As String) As Boolean
        obsolete = New List(Of StructureElement)()
        failure = String.Empty
        If plan Is Nothing OrElse Not plan.IsValid Then
            failure = If(plan Is Nothing, "План повторной раскладки не задан.", plan.Failure)
            Return False
        End If

        Dim before = New Dictionary(Of SupportRelayoutElementKey, Topomatic.Dwg.Entities.DwgEntity)()
        Dim identities = New Dictionary(Of SupportRelayoutElementKey, String)()
        If beforeElements IsNot Nothing Then
            For Each Element In beforeElements
                Dim key As SupportRelayoutElementKey = Nothing
                ' Only the first owned element with an entity per key is remembered, so later
                ' duplicates in the before list cannot replace the entity or the identity used for
                ' matching.
                If IsOwnedByPlan(Element, plan, kind, key) AndAlso Not before.ContainsKey(key) AndAlso Element.DWGEntity IsNot Nothing Then
                    before.Add(key, Element.DWGEntity)
                    identities.Add(key, Element.IdElement)
                End If
            Next
        End If

        Dim after = New Dictionary(Of SupportRelayoutElementKey, List(Of StructureElement))()
        If afterElements IsNot Nothing Then
            For Each Element In afterElements
                Dim key As SupportRelayoutElementKey = Nothing
                If Not IsOwnedByPlan(Element, plan, kind, key) Then Continue For
                If Not after.ContainsKey(key) Then after.Add(key, New List(Of StructureElement)())
                after(key).Add(Element)
            Next
        End If

        ' Every expected key is checked before anything is marked obsolete, and obsolete is
        ' cleared on failure. An incomplete build therefore never causes removals through
        ' Reconcile.
        For Each key In plan.Expected
            If after.ContainsKey(key) AndAlso after(key).Any(Function(item) item IsNot Nothing AndAlso item.DWGEntity IsNot Nothing) Then Continue For
            failure = "После построения отсутствует обязательный элемент опоры: " & key.ToString()
            obsolete.Clear()
            Return False
        Next

        For Each afterItem In after
            ' The key is owned but not expected, for example an optional contour whose codes are
            ' no longer drawable. Every element with an entity under it is discarded.
            If Not plan.Expected.Contains(afterItem.Key) Then
                obsolete.AddRange(afterItem.Value.Where(Function(item) item IsNot Nothing AndAlso item.DWGEntity IsNot Nothing))
                Continue For
            End If
            Dim existing As Topomatic.Dwg.Entities.DwgEntity = Nothing
            Dim selected As StructureElement = Nothing
            ' The element to keep is chosen in order of preference: same entity reference as
            ' before, then same IdElement compared ordinally, then the first element with an
            ' entity. For example, if rebuilt elements X and Y share a key and Y.DWGEntity is the
            ' very entity recorded before, Y is kept and X becomes obsolete.
            If before.TryGetValue(afterItem.Key, existing) Then
                selected = afterItem.Value.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.DWGEntity IsNot Nothing AndAlso Object.ReferenceEquals(item.DWGEntity, existing))
            End If
            If selected Is Nothing Then
                Dim identity As String = Nothing
                If identities.TryGetValue(afterItem.Key, identity) AndAlso Not String.IsNullOrWhiteSpace(identity) Then
                    selected = afterItem.Value.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.DWGEntity IsNot Nothing AndAlso String.Equals(item.IdElement, identity, StringComparison.Ordinal))
                End If
            End If
            If selected Is Nothing Then selected = afterItem.Value.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.DWGEntity IsNot Nothing)
            ' Nothing items and items without an entity are never added to obsolete, since there
            ' would be nothing in the drawing to remove.
            For Each item In afterItem.Value
                If item IsNot Nothing AndAlso item.DWGEntity IsNot Nothing AndAlso Not Object.ReferenceEquals(item, selected) Then obsolete.Add(item)
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Flattens both dictionaries, selects the obsolete elements, then removes their entities from
    ''' the drawing's active space. When selection fails, the function returns False with the
    ''' failure message and leaves the drawing untouched.
    ''' </summary>
    Friend Shared Function Reconcile(ByVal drawing As Topomatic.Dwg.Drawing,
                                     ByVal beforeDictionary As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                     ByVal afterDictionary As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                     ByVal plan As SupportRelayoutPlan,
                                     ByVal kind As SupportKind,
                                     ByRef failure As String) As Boolean
        Dim obsolete As List(Of StructureElement) = Nothing
        If Not TrySelectObsolete(Flatten(beforeDictionary), Flatten(afterDictionary), plan, kind, obsolete, failure) Then
            Return False
        End If

        For Each Element In obsolete
            Dim entity = Element.DWGEntity
            ' The Contains check skips entities that are not in the active space, for example one
            ' already removed or shared by two obsolete elements.
            If entity IsNot Nothing AndAlso
               drawing.ActiveSpace.Entities.Contains(entity) Then
                drawing.ActiveSpace.Entities.Remove(entity)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Gives the same key text used for plan matching, but without the ownership checks. There is
    ''' no bridge-class test and no kind test, and no plan is involved. On failure the identity is
    ''' set to an empty string and the function returns False.
    ''' </summary>
    Friend Shared Function TryGetLogicalIdentity(ByVal element As StructureElement, ByRef identity As String) As Boolean
        Dim key As SupportRelayoutElementKey = Nothing
        If Not TryCreateKey(element, key) Then
            identity = String.Empty
            Return False
        End If
        identity = key.ToString()
        Return True
    End Function

    ''' <summary>
    ''' Applies its filters in order: the Pillars bridge class, a class allowed for the kind, a type
    ''' allowed for that class, a parsable key, then bridge id, pillar number and owner list. key
    ''' can already be filled when the last comparison returns False, so callers use it only after a
    ''' True result.
    ''' </summary>
    Private Shared Function IsOwnedByPlan(ByVal element As StructureElement,
                                          ByVal plan As SupportRelayoutPlan,
                                          ByVal kind As SupportKind,
                                          ByRef key As SupportRelayoutElementKey) As Boolean
        If element Is Nothing OrElse plan Is Nothing Then Return False
        If element.ClassBridgeObject <> StructureElement.classBridge.Pillars Then Return False
        If Not IsOwnedClass(element.ClassObject, kind) Then Return False
        If Not IsOwnedObjectType(element.ClassObject, element.Name) Then Return False
        If Not TryCreateKey(element, key) Then Return False
        ' BridgeId comes from element.IdStructure and is compared ordinally, so identifiers that
        ' differ only in letter case do not match.
        Return String.Equals(key.BridgeId, plan.BridgeId, StringComparison.Ordinal) AndAlso
               key.NumberPillar = plan.NumberPillar AndAlso
               plan.NumberSubPillars.Contains(key.NumberSubPillar)
    End Function

    ''' <summary>
    ''' Builds a key from IdStructure, the class, the type and up to four integers read from the
    ''' JSON in KeyParameter. Each class reads its numbers under a fixed list of alias names, tried
    ''' in order, so that the first, second and third values line up with the numbers the Add*
    ''' routines pass to Require.
    ''' </summary>
    Private Shared Function TryCreateKey(ByVal element As StructureElement,
                                         ByRef key As SupportRelayoutElementKey) As Boolean
        key = Nothing
        If element Is Nothing OrElse String.IsNullOrWhiteSpace(element.IdStructure) OrElse
           String.IsNullOrWhiteSpace(element.KeyParameter) Then Return False
        If Not IsOwnedObjectType(element.ClassObject, element.Name) Then Return False

        Dim data As Newtonsoft.Json.Linq.JObject
        Try
            ' JObject.Parse throws on malformed text or on JSON whose root is not an object. Any
            ' such exception makes the key unavailable instead of stopping the caller's loop.
            data = Newtonsoft.Json.Linq.JObject.Parse(element.KeyParameter)
        Catch
            Return False
        End Try
        Dim owner As Integer
        If Not TryGetInteger(data, owner, "NumberPillar") Then Return False

        Dim first As Integer = 0, second As Integer = 0, third As Integer = 0
        Select Case element.ClassObject
            Case StructureElement.classStructure.NozzlePillar,
                 StructureElement.classStructure.RigelPillar,
                 StructureElement.classStructure.CabinetWallPillar,
                 StructureElement.classStructure.GrillagePillar,
                 StructureElement.classStructure.PreparationPillar
                ' For this group "Number" is tried before the sub-pillar names, and second and
                ' third stay 0 as RequireScalar expects. For example,
                ' {"NumberPillar":2,"Number":1} on a nozzle gives owner 2, first 1, second 0 and
                ' third 0.
                If Not TryGetInteger(data, first, "Number", "NumberSubPillar", "NumberSubPillars") Then
                    Return False
                End If
            Case StructureElement.classStructure.HandLeftPillar,
                 StructureElement.classStructure.HandRightPillar,
                 StructureElement.classStructure.PostcardLeftPillar,
                 StructureElement.classStructure.PostcardRightPillar
                ' Hands and postcards try the sub-pillar names before "Number", matching AddHand
                ' and AddPostcard, which use NumberSubPillar as the owner.
                If Not TryGetInteger(data, first, "NumberSubPillar", "NumberSubPillars", "Number") Then
                    Return False
                End If
            Case StructureElement.classStructure.SubFermenters
                If Not TryGetInteger(data, first, "NumberSubPillar", "NumberSubPillars") OrElse
                   Not TryGetInteger(data, second, "NumberProlet", "NumberColumn") OrElse
                   Not TryGetInteger(data, third, "NumberRow") Then
                    Return False
                End If
            ' For racks the plural name is tried first. The rack number comes from NumberRack or
            ' Number and third stays 0, matching the Require calls in AddRacks, which pass
            ' (NumberSubPillars, Number, 0).
            Case StructureElement.classStructure.RackPillar
                If Not TryGetInteger(data, first, "NumberSubPillars", "NumberSubPillar") OrElse
                   Not TryGetInteger(data, second, "NumberRack", "Number") Then
                    Return False
                End If
            ' For piles, second is the column and third is the row, the same order AddPiles passes
            ' to Require.
            Case StructureElement.classStructure.PilePillar
                If Not TryGetInteger(data, first, "NumberSubPillars", "NumberSubPillar") OrElse
                   Not TryGetInteger(data, second, "NumberColumn") OrElse
                   Not TryGetInteger(data, third, "NumberRow") Then
                    Return False
                End If
            Case Else
                Return False
        End Select
        ' The owner must be positive and first and second must not be negative. third may be
        ' negative only for SubFermenters. For example, "NumberPillar":0 or a pile row of -1
        ' rejects the key.
        If owner <= 0 OrElse first < 0 OrElse second < 0 OrElse
           (third < 0 AndAlso element.ClassObject <> StructureElement.classStructure.SubFermenters) Then Return False
        key = New SupportRelayoutElementKey(element.IdStructure, element.ClassObject, element.Name,
                                           owner, first, second, third)
        Return True
    End Function

    ''' <summary>
    ''' Tries the names in order, ignoring case. A name whose value is null is skipped and the next
    ''' alias is tried. The first non-null value decides the result: an in-range Integer token or a
    ''' parsable String succeeds, and any other type, such as a Float or a Boolean, fails without
    ''' looking at later names. For example, {"Number":null,"NumberSubPillar":"4"} yields 4, while
    ''' {"Number":1.0} yields False.
    ''' </summary>
    Private Shared Function TryGetInteger(ByVal data As Newtonsoft.Json.Linq.JObject, ByRef result As Integer, ByVal ParamArray names() As String) As Boolean
        For Each Name In names
            Dim token As Newtonsoft.Json.Linq.JToken = Nothing
            If data.TryGetValue(Name, StringComparison.OrdinalIgnoreCase, token) AndAlso token IsNot Nothing Then
                If token.Type = Newtonsoft.Json.Linq.JTokenType.Null Then Continue For
                If token.Type = Newtonsoft.Json.Linq.JTokenType.Integer Then
                    Dim value As Long
                    ' The token text is parsed as Long and then range-checked. For example,
                    ' 3000000000 parses but exceeds Integer.MaxValue, so the function returns
                    ' False. An integer too large even for Long fails TryParse and also returns
                    ' False.
                    If Not Long.TryParse(token.ToString(), Globalization.NumberStyles.Integer,
                                         Globalization.CultureInfo.InvariantCulture, value) OrElse
                       value < Integer.MinValue OrElse value > Integer.MaxValue Then Return False
                    result = CInt(value)
                    Return True
                End If
                If token.Type = Newtonsoft.Json.Linq.JTokenType.String Then
                    ' NumberStyles.Integer accepts surrounding whitespace and a leading sign. So "
                    ' -2 " parses to -2, and the range checks in TryCreateKey then decide whether
                    ' that value is allowed.
                    Return Integer.TryParse(token.Value(Of String)(), Globalization.NumberStyles.Integer,
                                            Globalization.CultureInfo.InvariantCulture, result)
                End If
                Return False
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Classes outside both groups, including any unknown class, give False, so their elements are
    ''' never owned.
    ''' </summary>
    Private Shared Function IsOwnedClass(ByVal classObject As StructureElement.classStructure, ByVal kind As SupportKind) As Boolean
        Select Case classObject
            Case StructureElement.classStructure.SubFermenters,
                 StructureElement.classStructure.RackPillar,
                 StructureElement.classStructure.GrillagePillar,
                 StructureElement.classStructure.PreparationPillar,
                 StructureElement.classStructure.PilePillar
                Return True
            Case StructureElement.classStructure.NozzlePillar,
                 StructureElement.classStructure.CabinetWallPillar,
                 StructureElement.classStructure.HandLeftPillar,
                 StructureElement.classStructure.HandRightPillar,
                 StructureElement.classStructure.PostcardLeftPillar,
                 StructureElement.classStructure.PostcardRightPillar
                Return kind = SupportKind.Last
            Case StructureElement.classStructure.RigelPillar
                Return kind = SupportKind.Middle
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Whitelist of element types per class. Any pair not listed gives False, so TryCreateKey
    ''' refuses to key it and the reconciler leaves it alone. The two contourNozzle console types
    ''' appear under both NozzlePillar and RigelPillar.
    ''' </summary>
    Private Shared Function IsOwnedObjectType(ByVal classObject As StructureElement.classStructure, ByVal objectType As StructureElement.typeObject) As Boolean
        Select Case classObject
            Case StructureElement.classStructure.NozzlePillar
                Select Case objectType
                    Case StructureElement.typeObject.axisNozzle,
                         StructureElement.typeObject.contourNozzleTop,
                         StructureElement.typeObject.contourNozzleBottom,
                         StructureElement.typeObject.contourNozzleCabinetWall,
                         StructureElement.typeObject.contourNozzleLeftConsole,
                         StructureElement.typeObject.contourNozzleRightConsole,
                         StructureElement.typeObject.modelNozzle
                        Return True
                End Select
            Case StructureElement.classStructure.RigelPillar
                Select Case objectType
                    Case StructureElement.typeObject.axisRigel,
                         StructureElement.typeObject.contourNozzleLeftConsole,
                         StructureElement.typeObject.contourNozzleRightConsole,
                         StructureElement.typeObject.counterRigelTop,
                         StructureElement.typeObject.counterRigelBottom,
                         StructureElement.typeObject.modelRigel,
                         StructureElement.typeObject.contourRigelCenter
                        Return True
                End Select
            Case StructureElement.classStructure.CabinetWallPillar
                Select Case objectType
                    Case StructureElement.typeObject.axisCabinetWall,
                         StructureElement.typeObject.contourCabinetWallTop,
                         StructureElement.typeObject.contourCabinetWallBottom,
                         StructureElement.typeObject.contourCabinetWallPlateTop,
                         StructureElement.typeObject.contourCabinetWallPlateBottom,
                         StructureElement.typeObject.modelCabinetWall,
                         StructureElement.typeObject.modelCabinetWallPlate,
                         StructureElement.typeObject.lineCabinetWallPlate
                        Return True
                End Select
            Case StructureElement.classStructure.HandLeftPillar
                Select Case objectType
                    Case StructureElement.typeObject.axisLeftHand,
                         StructureElement.typeObject.counterLeftHandTop,
                         StructureElement.typeObject.counterLeftHandBottom,
                         StructureElement.typeObject.modelLeftHand,
                         StructureElement.typeObject.counterLeftHandCorniceTop,
                         StructureElement.typeObject.counterLeftHandCorniceBottom,
                         StructureElement.typeObject.modelLeftHandCornice
                        Return True
                End Select
            Case StructureElement.classStructure.HandRightPillar
                Select Case objectType
                    Case StructureElement.typeObject.axisRightHand,
                         StructureElement.typeObject.counterRightHandTop,
                         StructureElement.typeObject.counterRightHandBottom,
                         StructureElement.typeObject.modelRightHand,
                         StructureElement.typeObject.counterRightHandCorniceTop,
                         StructureElement.typeObject.counterRightHandCorniceBottom,
                         StructureElement.typeObject.modelRightHandCornice
                        Return True
                End Select
            Case StructureElement.classStructure.PostcardLeftPillar
                Select Case objectType
                    Case StructureElement.typeObject.axisLeftPostcard,
                         StructureElement.typeObject.counterLeftPostcardTop,
                         StructureElement.typeObject.counterLeftPostcardBottom,
                         StructureElement.typeObject.modelLeftPostcard
                        Return True
                End Select
            Case StructureElement.classStructure.PostcardRightPillar
                Select Case objectType
                    Case StructureElement.typeObject.axisRightPostcard,
                         StructureElement.typeObject.counterRightPostcardTop,
                         StructureElement.typeObject.counterRightPostcardBottom,
                         StructureElement.typeObject.modelRightPostcard
                        Return True
                End Select
            Case StructureElement.classStructure.SubFermenters
                Select Case objectType
                    Case StructureElement.typeObject.axisSubFermenters,
                         StructureElement.typeObject.counterSubFermentersTop,
                         StructureElement.typeObject.counterSubFermentersBottom,
                         StructureElement.typeObject.modelSubFermenters,
                         StructureElement.typeObject.counterSubFermentersUTop,
                         StructureElement.typeObject.counterSubFermentersUBottom,
                         StructureElement.typeObject.modelUSubFermenters
                        Return True
                End Select
            Case StructureElement.classStructure.RackPillar
                Select Case objectType
                    Case StructureElement.typeObject.axisRack,
                         StructureElement.typeObject.counterRackTop,
                         StructureElement.typeObject.counterRackBottom,
                         StructureElement.typeObject.modelRack
                        Return True
                End Select
            Case StructureElement.classStructure.GrillagePillar
                Select Case objectType
                    Case StructureElement.typeObject.axisGrillage,
                         StructureElement.typeObject.counterGrillageTop,
                         StructureElement.typeObject.counterGrillageBottom,
                         StructureElement.typeObject.modelGrillage
                        Return True
                End Select
            Case StructureElement.classStructure.PreparationPillar
                Select Case objectType
                    Case StructureElement.typeObject.axisPreparation,
                         StructureElement.typeObject.counterPreparationTop,
                         StructureElement.typeObject.counterPreparationBottom,
                         StructureElement.typeObject.modelPreparation
                        Return True
                End Select
            Case StructureElement.classStructure.PilePillar
                Select Case objectType
                    Case StructureElement.typeObject.axisPile,
                         StructureElement.typeObject.counterPileTop,
                         StructureElement.typeObject.counterPileBottom,
                         StructureElement.typeObject.modelPile
                        Return True
                End Select
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Concatenates every list in the dictionary and skips Nothing lists. Nothing items inside a
    ''' list are kept, and TrySelectObsolete ignores them through IsOwnedByPlan.
    ''' </summary>
    Private Shared Function Flatten(ByVal dictionary As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As List(Of StructureElement)
        Dim result = New List(Of StructureElement)()
        If dictionary Is Nothing Then Return result
        For Each item In dictionary.Values
            If item IsNot Nothing Then
                result.AddRange(item)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' For components with no column or row, second and third are always 0, which is what
    ''' TryCreateKey leaves them as for those classes.
    ''' </summary>
    Private Shared Sub RequireScalar(ByVal plan As SupportRelayoutPlan,
                                     ByVal classObject As StructureElement.classStructure,
                                     ByVal numberSubPillar As Integer,
                                     ByVal ParamArray objectTypes() As StructureElement.typeObject)
        For Each Type In objectTypes
            plan.Require(classObject, Type, numberSubPillar, 0, 0)
        Next
    End Sub

    ''' <summary>
    ''' Each SubFermenters entry registers its sub-pillar as an owner, then requires four base
    ''' types. The widening types are required only when the secondary points are complete. Failures
    ''' invalidate the plan and move on to the next entry, so one bad entry does not hide the rest.
    ''' </summary>
    Private Shared Sub AddSubFermenters(ByVal plan As SupportRelayoutPlan,
                                        ByVal values() As SubFermenters)
        If values Is Nothing Then Return
        For Each item In values
            If item Is Nothing Then
                plan.Invalidate("Массив подферменников содержит пустой элемент.")
                Continue For
            End If
            plan.IncludeOwner(item.NumberSubPillar)
            ' A negative NumberProlet is rejected while NumberRow is not range-checked, matching
            ' TryCreateKey, which allows a negative third number only for SubFermenters.
            If item.NumberPillar <> plan.NumberPillar OrElse
               item.NumberProlet < 0 OrElse
               Not HasBearingPrimaryModel(item._elementBridgePoint) Then
                plan.Invalidate("Не рассчитана геометрия подферменника.")
                Continue For
            End If
            plan.Require(StructureElement.classStructure.SubFermenters,
                         StructureElement.typeObject.axisSubFermenters,
                         item.NumberSubPillar, item.NumberProlet, item.NumberRow)
            plan.Require(StructureElement.classStructure.SubFermenters,
                         StructureElement.typeObject.counterSubFermentersTop,
                         item.NumberSubPillar, item.NumberProlet, item.NumberRow)
            plan.Require(StructureElement.classStructure.SubFermenters,
                         StructureElement.typeObject.counterSubFermentersBottom,
                         item.NumberSubPillar, item.NumberProlet, item.NumberRow)
            plan.Require(StructureElement.classStructure.SubFermenters,
                         StructureElement.typeObject.modelSubFermenters,
                         item.NumberSubPillar, item.NumberProlet, item.NumberRow)
            ' The widening is required when the secondary points exist. If they do not, a positive
            ' DeltaHeight together with a positive TopWidthU means a widening was asked for but
            ' never computed. For example, DeltaHeight 0.2 and TopWidthU 0.5 with no secondary
            ' points invalidate the plan, while a zero in either value means no widening is
            ' expected.
            If HasBearingSecondaryModel(item._elementBridgePoint) Then
                plan.Require(StructureElement.classStructure.SubFermenters,
                             StructureElement.typeObject.counterSubFermentersUTop,
                             item.NumberSubPillar, item.NumberProlet, item.NumberRow)
                plan.Require(StructureElement.classStructure.SubFermenters,
                             StructureElement.typeObject.counterSubFermentersUBottom,
                             item.NumberSubPillar, item.NumberProlet, item.NumberRow)
                plan.Require(StructureElement.classStructure.SubFermenters,
                             StructureElement.typeObject.modelUSubFermenters,
                             item.NumberSubPillar, item.NumberProlet, item.NumberRow)
            ElseIf item.DeltaHeight > 0 AndAlso item.TopWidthU > 0 Then
                plan.Invalidate("Не рассчитана геометрия уширения подферменника.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' SideHand selects the class and the seven element types for a left or right hand, and any
    ''' other side invalidates the plan. The cornice types follow the same rule as the cabinet-wall
    ''' plate: required when secondary points exist, and an error when positive cornice sizes have
    ''' no computed points.
    ''' </summary>
    Private Shared Sub AddHand(ByVal plan As SupportRelayoutPlan,
                               ByVal value As HandPillar)
        If value Is Nothing Then Return
        plan.IncludeOwner(value.NumberSubPillar)
        ' A hand that names another pillar gets the geometry message rather than a separate pillar
        ' message, because both tests share one condition.
        If value.NumberPillar <> plan.NumberPillar OrElse Not HasPrimaryModel(value._elementBridgePoint) Then
            plan.Invalidate("Не рассчитана геометрия откосного крыла.")
            Return
        End If

        Dim classObject As StructureElement.classStructure
        Dim axis As StructureElement.typeObject
        Dim top As StructureElement.typeObject
        Dim bottom As StructureElement.typeObject
        Dim model As StructureElement.typeObject
        Dim corniceTop As StructureElement.typeObject
        Dim corniceBottom As StructureElement.typeObject
        Dim corniceModel As StructureElement.typeObject
        If value.SideHand = Pillar.SidePillarElement.Left Then
            classObject = StructureElement.classStructure.HandLeftPillar
            axis = StructureElement.typeObject.axisLeftHand
            top = StructureElement.typeObject.counterLeftHandTop
            bottom = StructureElement.typeObject.counterLeftHandBottom
            model = StructureElement.typeObject.modelLeftHand
            corniceTop = StructureElement.typeObject.counterLeftHandCorniceTop
            corniceBottom = StructureElement.typeObject.counterLeftHandCorniceBottom
            corniceModel = StructureElement.typeObject.modelLeftHandCornice
        ElseIf value.SideHand = Pillar.SidePillarElement.Right Then
            classObject = StructureElement.classStructure.HandRightPillar
            axis = StructureElement.typeObject.axisRightHand
            top = StructureElement.typeObject.counterRightHandTop
            bottom = StructureElement.typeObject.counterRightHandBottom
            model = StructureElement.typeObject.modelRightHand
            corniceTop = StructureElement.typeObject.counterRightHandCorniceTop
            corniceBottom = StructureElement.typeObject.counterRightHandCorniceBottom
            corniceModel = StructureElement.typeObject.modelRightHandCornice
        Else
            plan.Invalidate("Не задана сторона откосного крыла.")
            Return
        End If
        RequireScalar(plan, classObject, value.NumberSubPillar, axis, top, bottom, model)
        If HasSecondaryModel(value._elementBridgePoint) Then
            RequireScalar(plan, classObject, value.NumberSubPillar, corniceTop, corniceBottom, corniceModel)
        ElseIf value.WidthCornice > 0 AndAlso value.HeightCornice > 0 Then
            plan.Invalidate("Не рассчитана геометрия карниза откосного крыла.")
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as AddHand without a secondary part. The owner is registered, then the pillar
    ''' and the model are checked, then SidePostcard chooses the left or right class and its four
    ''' types. An unset side invalidates the plan.
    ''' </summary>
    Private Shared Sub AddPostcard(ByVal plan As SupportRelayoutPlan,
                                   ByVal value As PostcardPillar)
        If value Is Nothing Then Return
        plan.IncludeOwner(value.NumberSubPillar)
        If value.NumberPillar <> plan.NumberPillar OrElse Not HasPrimaryModel(value._elementBridgePoint) Then
            plan.Invalidate("Не рассчитана геометрия обратного открылка.")
            Return
        End If
        If value.SidePostcard = Pillar.SidePillarElement.Left Then
            RequireScalar(plan, StructureElement.classStructure.PostcardLeftPillar, value.NumberSubPillar,
                          StructureElement.typeObject.axisLeftPostcard,
                          StructureElement.typeObject.counterLeftPostcardTop,
                          StructureElement.typeObject.counterLeftPostcardBottom,
                          StructureElement.typeObject.modelLeftPostcard)
        ElseIf value.SidePostcard = Pillar.SidePillarElement.Right Then
            RequireScalar(plan, StructureElement.classStructure.PostcardRightPillar, value.NumberSubPillar,
                          StructureElement.typeObject.axisRightPostcard,
                          StructureElement.typeObject.counterRightPostcardTop,
                          StructureElement.typeObject.counterRightPostcardBottom,
                          StructureElement.typeObject.modelRightPostcard)
        Else
            plan.Invalidate("Не задана сторона обратного открылка.")
        End If
    End Sub

    ''' <summary>
    ''' Runs only when racks are flagged present, so a Nothing or empty array is itself an error.
    ''' Each rack needs the right pillar, a positive number, a positive height, a drawable model and
    ''' a type. Only then are its size fields checked and its four element types required, keyed by
    ''' sub-pillar and rack number.
    ''' </summary>
    Private Shared Sub AddRacks(ByVal plan As SupportRelayoutPlan,
                                ByVal values() As RackPillar)
        If values Is Nothing OrElse values.Length = 0 Then
            plan.Invalidate("Не заданы характеристики стоек.")
            Return
        End If
        For Each item In values
            If item Is Nothing Then
                plan.Invalidate("Массив стоек содержит пустой элемент.")
                Continue For
            End If
            plan.IncludeOwner(item.NumberSubPillars)
            If item.NumberPillar <> plan.NumberPillar OrElse item.Number <= 0 OrElse Not IsPositiveFinite(item.Height) OrElse
               Not HasDrawableRackModel(item) Then
                plan.Invalidate("Не рассчитана геометрия стойки.")
                Continue For
            End If
            If item.RackType = RackPillar.TypeRack.None Then
                plan.Invalidate("Не задан тип стойки.")
                Continue For
            End If
            Dim classicSizes As Boolean
            ' For Custom racks the size check is whether BridgeCustomRackGeometry.Validate returns
            ' without throwing. Every other type starts from a positive finite Diameter.
            If item.RackType = RackPillar.TypeRack.Custom Then
                Try
                    BridgeCustomRackGeometry.Validate(item.CustomGeometry)
                    classicSizes = True
                Catch
                    classicSizes = False
                End Try
            Else
                classicSizes = IsPositiveFinite(item.Diameter)
            End If
            ' Trapezoidal racks must also pass the Diameter check and need both widths as well.
            ' For example, Diameter 0.6, WidthTop 0.4 and WidthBottom 0 give the invalid-size
            ' message.
            If item.RackType = RackPillar.TypeRack.Trapezoidal Then classicSizes = classicSizes AndAlso IsPositiveFinite(item.WidthTop) AndAlso IsPositiveFinite(item.WidthBottom)
            If Not classicSizes Then
                plan.Invalidate("Заданы некорректные размеры стойки.")
                Continue For
            End If
            plan.Require(StructureElement.classStructure.RackPillar,
                         StructureElement.typeObject.axisRack,
                         item.NumberSubPillars, item.Number, 0)
            plan.Require(StructureElement.classStructure.RackPillar,
                         StructureElement.typeObject.counterRackTop,
                         item.NumberSubPillars, item.Number, 0)
            plan.Require(StructureElement.classStructure.RackPillar,
                         StructureElement.typeObject.counterRackBottom,
                         item.NumberSubPillars, item.Number, 0)
            plan.Require(StructureElement.classStructure.RackPillar,
                         StructureElement.typeObject.modelRack,
                         item.NumberSubPillars, item.Number, 0)
        Next
    End Sub

    ''' <summary>
    ''' Called only when the grillage is flagged present, so Nothing counts as an error. The
    ''' grillage must name this pillar and have a computed model, and then its four types are
    ''' required under its own Number.
    ''' </summary>
    Private Shared Sub AddGrillage(ByVal plan As SupportRelayoutPlan,
                                   ByVal value As GrillagePillar)
        If value Is Nothing Then
            plan.Invalidate("Не заданы характеристики ростверка.")
            Return
        End If
        plan.IncludeOwner(value.Number)
        If value.NumberPillar <> plan.NumberPillar Then
            plan.Invalidate("Ростверк относится к другой опоре.")
        ElseIf HasPrimaryModel(value._elementBridgePoint) Then
            RequireScalar(plan, StructureElement.classStructure.GrillagePillar, value.Number,
                          StructureElement.typeObject.axisGrillage,
                          StructureElement.typeObject.counterGrillageTop,
                          StructureElement.typeObject.counterGrillageBottom,
                          StructureElement.typeObject.modelGrillage)
        Else
            plan.Invalidate("Не рассчитана геометрия ростверка.")
        End If
    End Sub

    ''' <summary>
    ''' Same rules as AddGrillage applied to the preparation: Nothing is an error, a foreign pillar
    ''' is an error, and missing model points are an error. Otherwise its four types are required
    ''' under its Number.
    ''' </summary>
    Private Shared Sub AddPreparation(ByVal plan As SupportRelayoutPlan,
                                      ByVal value As PreparationPillar)
        If value Is Nothing Then
            plan.Invalidate("Не заданы характеристики подготовки.")
            Return
        End If
        plan.IncludeOwner(value.Number)
        If value.NumberPillar <> plan.NumberPillar Then
            plan.Invalidate("Подготовка относится к другой опоре.")
        ElseIf HasPrimaryModel(value._elementBridgePoint) Then
            RequireScalar(plan, StructureElement.classStructure.PreparationPillar, value.Number,
                          StructureElement.typeObject.axisPreparation,
                          StructureElement.typeObject.counterPreparationTop,
                          StructureElement.typeObject.counterPreparationBottom,
                          StructureElement.typeObject.modelPreparation)
        Else
            plan.Invalidate("Не рассчитана геометрия подготовки.")
        End If
    End Sub

    ''' <summary>
    ''' Each pile must name this pillar, have positive column, row and height, a size fitting its
    ''' type and finite, distinct axis points, and a head inside its base. Only then are its axis,
    ''' top contour and model required. counterPileBottom is an owned type that is never required
    ''' here, so TrySelectObsolete discards any such element found after the build.
    ''' </summary>
    Private Shared Sub AddPiles(ByVal plan As SupportRelayoutPlan,
                                ByVal values() As PilePillar,
                                ByVal userPillar As Pillar,
                                ByVal racks() As RackPillar,
                                ByVal grillage As GrillagePillar,
                                ByVal nozzle As NozzlePillar,
                                ByVal rigel As RigelPillar)
        If values Is Nothing Then Return
        For Each item In values
            If item Is Nothing Then
                plan.Invalidate("Массив свай содержит пустой элемент.")
                Continue For
            End If
            plan.IncludeOwner(item.NumberSubPillars)
            If item.NumberPillar <> plan.NumberPillar OrElse item.NumberColumn <= 0 OrElse
               item.NumberRow <= 0 OrElse Not IsPositiveFinite(item.Height) Then
                plan.Invalidate("Заданы некорректные параметры сваи.")
            ElseIf Not ((item.Type = PilePillar.TypePile.Drilling AndAlso IsPositiveFinite(item.Diameter)) OrElse
                        (item.Type = PilePillar.TypePile.IBeam AndAlso IsPositiveFinite(item.Width))) OrElse
                   Not HasValidPilePoints(item._elementBridgePoint) Then
                plan.Invalidate("Не рассчитана геометрия сваи.")
            ElseIf Not IsPileHeadInsideBase(plan, item, userPillar, racks, grillage, nozzle, rigel) Then
                plan.Invalidate("Оголовок сваи (ряд " & item.NumberRow.ToString(Globalization.CultureInfo.InvariantCulture) &
                                ", столбец " & item.NumberColumn.ToString(Globalization.CultureInfo.InvariantCulture) &
                                ") выходит за границы основания или основание не рассчитано.")
            Else
                plan.Require(StructureElement.classStructure.PilePillar,
                             StructureElement.typeObject.axisPile,
                             item.NumberSubPillars, item.NumberColumn, item.NumberRow)
                plan.Require(StructureElement.classStructure.PilePillar,
                             StructureElement.typeObject.counterPileTop,
                             item.NumberSubPillars, item.NumberColumn, item.NumberRow)
                plan.Require(StructureElement.classStructure.PilePillar,
                             StructureElement.typeObject.modelPile,
                             item.NumberSubPillars, item.NumberColumn, item.NumberRow)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chooses the containment test. Version-1 UnderRacks with piles in racks uses the station test
    ''' against the single matching rack. Version-1 ByIntervals or UnderRacks without grillage and
    ''' without piles in racks passes with no geometric test. Every other case resolves a base
    ''' footprint in plan coordinates and tests a circle or a square against it. Any exception
    ''' counts as outside.
    ''' </summary>
    Private Shared Function IsPileHeadInsideBase(ByVal plan As SupportRelayoutPlan,
                                                 ByVal pile As PilePillar,
                                                 ByVal userPillar As Pillar,
                                                 ByVal racks() As RackPillar,
                                                 ByVal grillage As GrillagePillar,
                                                 ByVal nozzle As NozzlePillar,
                                                 ByVal rigel As RigelPillar) As Boolean
        Try
            Dim layout = If(userPillar Is Nothing, Nothing, userPillar.PileLayout)
            If layout IsNot Nothing AndAlso layout.Version = 1 AndAlso
                layout.Mode = PileLayoutMode.UnderRacks AndAlso
               userPillar.PileInRack Then
                If racks Is Nothing Then Return False
                ' SingleOrDefault throws when two racks match, and the Catch below turns that into
                ' False. No match gives Nothing, which the station test also rejects.
                Dim rack = racks.SingleOrDefault(
                    Function(candidate) candidate IsNot Nothing AndAlso
                        candidate.Number = pile.NumberColumn AndAlso
                        candidate.NumberPillar = plan.NumberPillar AndAlso
                        candidate.NumberSubPillars = pile.NumberSubPillars)
                Return IsV1PileHeadInsideRackAtStation(pile, rack)
            End If
            ' layout is non-Nothing only when userPillar is, so userPillar can be read safely
            ' here.
            If layout IsNot Nothing AndAlso layout.Version = 1 AndAlso
               (layout.Mode = PileLayoutMode.ByIntervals OrElse
                layout.Mode = PileLayoutMode.UnderRacks) AndAlso
               Not userPillar.PresencGrillage AndAlso Not userPillar.PileInRack Then
                Return True
            End If
            Dim baseFootprint = ResolvePileBase(plan, pile, userPillar, racks, grillage, nozzle, rigel)
            If baseFootprint Is Nothing Then Return False
            If pile.Type = PilePillar.TypePile.Drilling Then
                Return ContainsCircle(baseFootprint, pile._elementBridgePoint.CenterTopPoint, pile.Diameter / 2)
            End If
            Return ContainsSquare(baseFootprint, PileHeadSquare(pile))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks a pile head against the rack's cross-section at the height where the head sits. The
    ''' head top is projected onto the rack axis and must lie on it, within tolerance, between the
    ''' rack's ends. The pile axis must point the same way as the rack axis within about 0.08
    ''' degrees. The head is then tested in a local frame whose origin is the axis point and whose
    ''' axes come from the rack rotation.
    ''' </summary>
    Friend Shared Function IsV1PileHeadInsideRackAtStation(ByVal pile As PilePillar,
                                                           ByVal rack As RackPillar) As Boolean
        Try
            If pile Is Nothing OrElse rack Is Nothing OrElse pile._elementBridgePoint Is Nothing OrElse
               rack._elementBridgePoint Is Nothing OrElse Not IsFinite(rack.Rotation) Then Return False
            Dim bottom = rack._elementBridgePoint.CenterBottomPoint
            Dim top = rack._elementBridgePoint.CenterTopPoint
            Dim headTop = pile._elementBridgePoint.CenterTopPoint
            Dim headBottom = pile._elementBridgePoint.CenterBottomPoint
            If Not IsFiniteVector(bottom) OrElse Not IsFiniteVector(top) OrElse
               Not IsFiniteVector(headTop) OrElse Not IsFiniteVector(headBottom) Then Return False
            Dim rackAxis = top - bottom
            Dim height = rackAxis.Length
            If Not IsPositiveFinite(height) Then Return False
            Dim normal = rackAxis / height
            ' offset is the distance of the head along the rack from its bottom. For example, with
            ' the bottom at z 0, the top at z 10 and the head at z 10.0005, offset 10.0005 passes
            ' the 10.001 limit, is clamped to 10, and gives a fraction of 1.
            Dim offset = Vector3D.Dot(headTop - bottom, normal)
            If offset < -PileFootprintTolerance OrElse
               offset > height + PileFootprintTolerance Then Return False
            offset = Math.Max(0, Math.Min(height, offset))
            Dim axisPoint = bottom + normal * offset
            Dim vertical = headTop - axisPoint
            ' vertical is the head's sideways distance from the rack axis. More than the tolerance
            ' means the pile is not centred in the rack.
            If vertical.Length > PileFootprintTolerance Then Return False
            Dim pileAxis = headTop - headBottom
            If Not IsPositiveFinite(pileAxis.Length) Then Return False
            pileAxis.Normalize()
            If Vector3D.Dot(pileAxis, normal) < 0.999999 Then Return False
            ' The width axis is the rack rotation direction in XY with its component along the
            ' rack axis removed. For a vertical rack it is unchanged, while a rack lying along its
            ' own rotation direction collapses it to zero length and returns False.
            Dim width = New Vector3D(Math.Cos(rack.Rotation),
                                     Math.Sin(rack.Rotation), 0)
            width = width - normal * Vector3D.Dot(width, normal)
            If Not IsPositiveFinite(width.Length) Then Return False
            width.Normalize()
            Dim depth = Vector3D.Cross(normal, width)
            If Not IsPositiveFinite(depth.Length) Then Return False
            depth.Normalize()
            Dim center = New NetTopologySuite.Geometries.Coordinate(
                              Vector3D.Dot(vertical, width),
                              Vector3D.Dot(vertical, depth))
            ' fraction runs from 0 at the rack bottom to 1 at the top, and RackStationFootprint
            ' uses it to interpolate Custom sections.
            Dim fraction = offset / height
            Dim rackBase As PileBaseFootprint =
                RackStationFootprint(rack, fraction, axisPoint, normal,
                                     width, depth)
            If rackBase Is Nothing Then Return False
            If pile.Type = PilePillar.TypePile.Drilling Then
                If Not IsPositiveFinite(pile.Diameter) Then Return False
                Return ContainsLocalCircle(rackBase, center, pile.Diameter / 2)
            End If
            If pile.Type <> PilePillar.TypePile.IBeam OrElse
               Not IsPositiveFinite(pile.Width) OrElse
               Not IsFinite(pile.Rotation) Then Return False
            ' For IBeam piles the pile rotation is projected into the section plane, and the
            ' square's corners at ±half along and across it are mapped into local coordinates. For
            ' example, Width 0.4 gives corners 0.2 from the center along both directions.
            Dim along = New Vector3D(Math.Cos(pile.Rotation),
                                     Math.Sin(pile.Rotation), 0)
            along = along - normal * Vector3D.Dot(along, normal)
            If Not IsPositiveFinite(along.Length) Then Return False
            along.Normalize()
            Dim across = Vector3D.Cross(normal, along)
            across.Normalize()
            Dim half = pile.Width / 2
            Dim corners = New List(Of NetTopologySuite.Geometries.Coordinate)()
            For Each signs In New Double()() {New Double() {-1, -1},
                                              New Double() {1, -1},
                                              New Double() {1, 1},
                                              New Double() {-1, 1}}
                Dim point = along * (signs(0) * half) + across * (signs(1) * half)
                corners.Add(New NetTopologySuite.Geometries.Coordinate(
                    center.X + Vector3D.Dot(point, width),
                    center.Y + Vector3D.Dot(point, depth)))
            Next
            Return ContainsSquare(rackBase, corners)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the rack cross-section in local coordinates centred on the axis point. A Circle
    ''' gives radius Diameter/2 at the origin. An Octagonal rack gives eight vertices at that
    ''' radius, the first on the width axis, since the local frame already carries the rack
    ''' rotation. Trapezoidal and Custom racks are built from coded points and interpolated
    ''' sections. Any other type gives Nothing.
    ''' </summary>
    Private Shared Function RackStationFootprint(ByVal rack As RackPillar,
                                                 ByVal fraction As Double,
                                                 ByVal axisPoint As Vector3D,
                                                 ByVal normal As Vector3D,
                                                 ByVal u As Vector3D,
                                                 ByVal v As Vector3D) As PileBaseFootprint
        Select Case rack.RackType
            Case RackPillar.TypeRack.Circle
                If Not IsPositiveFinite(rack.Diameter) Then Return Nothing
                Return New PileBaseFootprint(
                    New NetTopologySuite.Geometries.Coordinate(0, 0),
                    rack.Diameter / 2)
            Case RackPillar.TypeRack.Octagonal
                If Not IsPositiveFinite(rack.Diameter) Then Return Nothing
                Dim radius = rack.Diameter / 2
                Dim octagon = New List(Of NetTopologySuite.Geometries.Coordinate)()
                ' For example, Diameter 1 gives vertices (0.5, 0), (0.354, 0.354), (0, 0.5) and so
                ' on every 45 degrees.
                For index = 0 To 7
                    Dim angle = index * Math.PI / 4
                    octagon.Add(New NetTopologySuite.Geometries.Coordinate(
                        radius * Math.Cos(angle),
                        radius * Math.Sin(angle)))
                Next
                Return LocalPolygonFootprint(octagon, Nothing)
            Case RackPillar.TypeRack.Trapezoidal
                Return CodedTrapezoidStationFootprint(
                    rack, axisPoint, normal, u, v)
            Case RackPillar.TypeRack.Custom
                If rack.CustomGeometry Is Nothing OrElse
                   rack.CustomGeometry.Definition Is Nothing Then Return Nothing
                Dim station = BridgeCustomBeamGeometry.Interpolate(
                                  rack.CustomGeometry.Definition,
                                  fraction)
                ' The section's Y and Z become local x and y. These are assumed to run along the
                ' width and depth axes used for the pile head, with the outer ring and any hole
                ' rings kept as separate lists.
                Dim outer = New List(Of NetTopologySuite.Geometries.Coordinate)(station.Outer.Select(
                    Function(point) New NetTopologySuite.Geometries.Coordinate(
                        point.Y, point.Z)))
                Dim holes = New List(Of List(Of NetTopologySuite.Geometries.Coordinate))(station.Holes.Select(
                    Function(ring) New List(Of NetTopologySuite.Geometries.Coordinate)(ring.Select(
                        Function(point) New NetTopologySuite.Geometries.Coordinate(
                        point.Y, point.Z)))))
                Return LocalPolygonFootprint(outer, holes)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Cuts each of the four coded rack edges with the plane through axisPoint that is normal to
    ''' the rack axis, then expresses the cut points in the local u, v frame. Each code must occur
    ''' exactly once. The code order leftPt1, leftPt2, rightPt2, rightPt1 walks the outline so the
    ''' ring does not cross itself.
    ''' </summary>
    Private Shared Function CodedTrapezoidStationFootprint(ByVal rack As RackPillar,
                                                           ByVal axisPoint As Vector3D,
                                                           ByVal normal As Vector3D,
                                                           ByVal u As Vector3D,
                                                           ByVal v As Vector3D) As PileBaseFootprint
        If rack Is Nothing OrElse rack._elementBridgePoint Is Nothing OrElse
           rack._elementBridgePoint.ListPointModel Is Nothing Then Return Nothing
        Dim result = New List(Of NetTopologySuite.Geometries.Coordinate)()
        For Each code In {"leftPt1", "leftPt2", "rightPt2", "rightPt1"}
            Dim codeName As String = code
            Dim matches = rack._elementBridgePoint.ListPointModel.Values.Where(
                Function(candidate) candidate IsNot Nothing AndAlso String.Equals(candidate.Code, codeName, StringComparison.Ordinal)).ToList()
            If matches.Count <> 1 Then Return Nothing
            Dim point = matches(0)
            If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) OrElse
               Not IsFinite(point.dx) OrElse Not IsFinite(point.dy) OrElse Not IsFinite(point.dz) Then Return Nothing
            Dim top = New Vector3D(point.X, point.Y, point.Z)
            ' An edge runs from the coded top point (X, Y, Z) to its bottom at (X - dx, Y - dy, Z
            ' + dz). The same offset convention is used by CodedBottomFootprint.
            Dim bottom = New Vector3D(point.X - point.dx,
                                      point.Y - point.dy,
                                      point.Z + point.dz)
            If Not IsFiniteVector(top) OrElse Not IsFiniteVector(bottom) Then Return Nothing
            Dim axis = top - bottom
            Dim denominator = Vector3D.Dot(axis, normal)
            ' An edge almost parallel to the section plane, with a dot product of at most 1e-9,
            ' has no usable crossing, so the footprint is rejected.
            If Not IsFinite(denominator) OrElse Math.Abs(denominator) <= 0.000000001 Then Return Nothing
            ' For example, an edge from z 0 to z 10 with normal (0, 0, 1) and axisPoint at z 4
            ' gives a denominator of 10, a fraction of 0.4 and a fraction tolerance of 0.0001, the
            ' tolerance length expressed along the edge.
            Dim fraction = Vector3D.Dot(axisPoint - bottom, normal) / denominator
            Dim tolerance = PileFootprintTolerance / Math.Abs(denominator)
            If Not IsFinite(fraction) OrElse Not IsFinite(tolerance) OrElse
               fraction < -tolerance OrElse fraction > 1 + tolerance Then Return Nothing
            fraction = Math.Max(0, Math.Min(1, fraction))
            Dim vector = bottom + axis * fraction - axisPoint
            Dim x = Vector3D.Dot(vector, u)
            Dim y = Vector3D.Dot(vector, v)
            If Not IsFinite(x) OrElse Not IsFinite(y) Then Return Nothing
            result.Add(New NetTopologySuite.Geometries.Coordinate(x, y))
        Next
        Return LocalPolygonFootprint(result, Nothing)
    End Function

    ''' <summary>
    ''' Closes the outer ring and each hole by repeating its first coordinate, then builds the
    ''' polygon. Fewer than three outer points, an invalid polygon or zero area gives Nothing, so a
    ''' broken section can never count as containing a pile.
    ''' </summary>
    Private Shared Function LocalPolygonFootprint(ByVal outer As List(Of NetTopologySuite.Geometries.Coordinate),
                                                  ByVal holes As List(Of List(Of NetTopologySuite.Geometries.Coordinate))) As PileBaseFootprint
        If outer Is Nothing OrElse outer.Count < 3 Then Return Nothing
        Dim first = New List(Of NetTopologySuite.Geometries.Coordinate)(outer)
        first.Add(outer(0).Copy())
        Dim shell = FootprintFactory.CreateLinearRing(first.ToArray())
        Dim holeRings = If(holes Is Nothing,
                           New NetTopologySuite.Geometries.LinearRing(-1) {},
                           holes.Select(Function(hole)
                                            Dim ring = New List(Of NetTopologySuite.Geometries.Coordinate)(hole)
                                            ring.Add(hole(0).Copy())
                                            Return FootprintFactory.CreateLinearRing(ring.ToArray())
                                        End Function).ToArray())
        Dim polygon = FootprintFactory.CreatePolygon(shell, holeRings)
        If Not polygon.IsValid OrElse polygon.Area <= 0 Then Return Nothing
        Return New PileBaseFootprint(polygon)
    End Function

    ''' <summary>
    ''' For a circular base the head passes when its center distance plus its radius fits within the
    ''' base radius. For a polygon, clearance is the distance to the boundary when the point is
    ''' covered and the negative outside distance when it is not. For example, a center 0.3 inside
    ''' the nearest edge accepts a radius of 0.25 and rejects 0.35.
    ''' </summary>
    Private Shared Function ContainsLocalCircle(ByVal base As PileBaseFootprint,
                                                ByVal center As NetTopologySuite.Geometries.Coordinate,
                                                ByVal radius As Double) As Boolean
        If base Is Nothing OrElse center Is Nothing OrElse Not IsPositiveFinite(radius) Then Return False
        If base.CircleCenter IsNot Nothing Then
            Return Distance(center, base.CircleCenter) + radius <=
                   base.CircleRadius + PileFootprintTolerance
        End If
        If base.Polygon Is Nothing Then Return False
        Dim point = FootprintFactory.CreatePoint(center)
        Dim clearance = If(base.Polygon.Covers(point),
                           base.Polygon.Boundary.Distance(point),
                           -base.Polygon.Distance(point))
        Return radius <= clearance + PileFootprintTolerance
    End Function

    ''' <summary>
    ''' Finds the footprint a pile rests on, in plan coordinates. With piles in racks it must be the
    ''' single rack whose Number equals the pile column, and two matches give Nothing. Otherwise
    ''' grillage, nozzle and rigel are tried in that order. The first one with computed points
    ''' decides, and a pillar or sub-pillar mismatch returns Nothing instead of trying the next
    ''' candidate.
    ''' </summary>
    Private Shared Function ResolvePileBase(ByVal plan As SupportRelayoutPlan,
                                            ByVal pile As PilePillar,
                                            ByVal userPillar As Pillar,
                                            ByVal racks() As RackPillar,
                                            ByVal grillage As GrillagePillar,
                                            ByVal nozzle As NozzlePillar,
                                            ByVal rigel As RigelPillar) As PileBaseFootprint
        If userPillar IsNot Nothing AndAlso userPillar.PileInRack Then
            If racks Is Nothing Then Return Nothing
            Dim rack As RackPillar = Nothing
            For Each item In racks
                If item IsNot Nothing AndAlso
                   item.Number = pile.NumberColumn AndAlso
                   item.NumberPillar = plan.NumberPillar AndAlso
                   item.NumberSubPillars = pile.NumberSubPillars Then
                    If rack IsNot Nothing Then Return Nothing
                    rack = item
                End If
            Next
            Return RackFootprint(rack)
        End If
        ' The grillage is considered unless a version-1 pile layout is active without a grillage.
        ' When userPillar is Nothing the first operand is already True, so OrElse never reads
        ' PresencGrillage.
        If Not (userPillar IsNot Nothing AndAlso
            userPillar.PileLayout IsNot Nothing AndAlso
            userPillar.PileLayout.Version = 1 AndAlso
            (userPillar.PileLayout.ExplicitPlanReference.HasValue OrElse
              userPillar.PileLayout.Mode = PileLayoutMode.ByIntervals OrElse
              userPillar.PileLayout.Mode = PileLayoutMode.UnderRacks)) OrElse
           userPillar.PresencGrillage Then
            ' A grillage without enough computed points does not end the search, and the nozzle or
            ' rigel can still serve as the base.
            If HasCalculatedBase(grillage) Then
                If grillage.NumberPillar <> plan.NumberPillar OrElse
                   grillage.Number <> pile.NumberSubPillars Then Return Nothing
                Return CodedBottomFootprint(grillage._elementBridgePoint)
            End If
        End If
        If HasCalculatedBase(nozzle) Then
            If nozzle.NumberPillar <> plan.NumberPillar OrElse
               nozzle.Number <> pile.NumberSubPillars Then Return Nothing
            Return CodedBottomFootprint(nozzle._elementBridgePoint)
        End If
        If HasCalculatedBase(rigel) Then
            If rigel.NumberPillar <> plan.NumberPillar OrElse
               rigel.Number <> pile.NumberSubPillars Then Return Nothing
            Return CodedBottomFootprint(rigel._elementBridgePoint)
        End If
        Return Nothing
    End Function

    Private Shared Function HasCalculatedBase(ByVal value As GrillagePillar) As Boolean
        Return value IsNot Nothing AndAlso HasCalculatedBase(value._elementBridgePoint)
    End Function

    Private Shared Function HasCalculatedBase(ByVal value As NozzlePillar) As Boolean
        Return value IsNot Nothing AndAlso HasCalculatedBase(value._elementBridgePoint)
    End Function

    Private Shared Function HasCalculatedBase(ByVal value As RigelPillar) As Boolean
        Return value IsNot Nothing AndAlso HasCalculatedBase(value._elementBridgePoint)
    End Function

    ''' <summary>
    ''' Only counts the points, requiring more than three. CodedBottomFootprint checks later that
    ''' the needed coded points exist and are finite.
    ''' </summary>
    Private Shared Function HasCalculatedBase(ByVal points As PointsCollections) As Boolean
        Return points IsNot Nothing AndAlso points.ListPointModel IsNot Nothing AndAlso points.ListPointModel.Count > 3
    End Function

    ''' <summary>
    ''' Rack footprint in world XY for the non-station path. A Circle rack uses its bottom center,
    ''' Octagonal and Custom racks use ring helpers, and a Trapezoidal rack uses its coded bottom
    ''' points. Rotation is passed in radians to the octagon helper and converted to degrees for the
    ''' custom ring.
    ''' </summary>
    Private Shared Function RackFootprint(ByVal rack As RackPillar) As PileBaseFootprint
        If rack Is Nothing OrElse rack._elementBridgePoint Is Nothing Then Return Nothing
        Select Case rack.RackType
            Case RackPillar.TypeRack.Circle
                Return CircleFootprint(rack._elementBridgePoint.CenterBottomPoint, rack.Diameter / 2)
            Case RackPillar.TypeRack.Octagonal
                Return PolygonFootprint(BridgeGeometry.calculateVertexPolygon(
                                             rack._elementBridgePoint.StartAxisPoint, rack.Diameter / 2, 8, rack.Rotation))
            Case RackPillar.TypeRack.Trapezoidal
                Return CodedBottomFootprint(rack._elementBridgePoint)
            Case RackPillar.TypeRack.Custom
                ' Validate throwing here propagates to the Catch in IsPileHeadInsideBase, which
                ' reports the pile as outside.
                BridgeCustomRackGeometry.Validate(rack.CustomGeometry)
                Return PolygonFootprint(BridgeCustomRackGeometry.EndRing(rack.CustomGeometry,
                                                                         rack._elementBridgePoint.CenterBottomPoint,
                                                                         rack._elementBridgePoint.CenterTopPoint,
                                                                         rack.Rotation * 180 / Math.PI,
                                                                         False))
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Drops Z and keeps only a positive finite radius. For example, center (10, 5, 2) and radius
    ''' 0.4 give a circle at (10, 5).
    ''' </summary>
    Private Shared Function CircleFootprint(ByVal center As Vector3D,
                                            ByVal radius As Double) As PileBaseFootprint
        If Not IsFiniteVector(center) OrElse Not IsPositiveFinite(radius) Then Return Nothing
        Return New PileBaseFootprint(New NetTopologySuite.Geometries.Coordinate(center.X, center.Y),
                                     radius)
    End Function

    ''' <summary>
    ''' Takes the first point carrying each of the four codes, unlike the station version, which
    ''' demands exactly one. It turns each into its bottom point and returns their XY outline. A
    ''' missing code or a non-finite value gives Nothing.
    ''' </summary>
    Private Shared Function CodedBottomFootprint(ByVal points As PointsCollections) As PileBaseFootprint
        If points Is Nothing OrElse points.ListPointModel Is Nothing Then Return Nothing
        Dim result = New List(Of Vector3D)()
        For Each item In {"leftPt1", "leftPt2", "rightPt2", "rightPt1"}
            Dim point As PointStructure = Nothing
            For Each candidate In points.ListPointModel.Values
                If candidate IsNot Nothing AndAlso
                   String.Equals(candidate.Code, item, StringComparison.Ordinal) Then
                    point = candidate
                    Exit For
                End If
            Next
            If point Is Nothing OrElse Not IsFinite(point.X) OrElse
               Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) OrElse
               Not IsFinite(point.dx) OrElse Not IsFinite(point.dy) OrElse
               Not IsFinite(point.dz) Then Return Nothing
            result.Add(New Vector3D(point.X - point.dx,
                                    point.Y - point.dy,
                                    point.Z + point.dz))
        Next
        Return PolygonFootprint(result)
    End Function

    ''' <summary>
    ''' Projects the points to XY, closes the ring and requires a valid polygon of positive area.
    ''' Points in an order that makes the outline cross itself give Nothing.
    ''' </summary>
    Private Shared Function PolygonFootprint(ByVal points As IEnumerable(Of Vector3D)) As PileBaseFootprint
        If points Is Nothing Then Return Nothing
        Dim coordinates = New List(Of NetTopologySuite.Geometries.Coordinate)()
        For Each point In points
            If Not IsFiniteVector(point) Then Return Nothing
            coordinates.Add(New NetTopologySuite.Geometries.Coordinate(point.X, point.Y))
        Next
        If coordinates.Count < 3 Then Return Nothing
        coordinates.Add(coordinates(0).Copy())
        Dim polygon = FootprintFactory.CreatePolygon(coordinates.ToArray())
        If Not polygon.IsValid OrElse polygon.Area <= 0 Then Return Nothing
        Return New PileBaseFootprint(polygon)
    End Function

    ''' <summary>
    ''' Rotates the square's corners about the pile's top center by Rotation. For example, Width 0.4
    ''' and rotation 0 at (10, 5) give (9.8, 4.8), (10.2, 4.8), (10.2, 5.2), (9.8, 5.2). Bad input
    ''' gives Nothing, which ContainsSquare rejects.
    ''' </summary>
    Private Shared Function PileHeadSquare(ByVal pile As PilePillar) As List(Of NetTopologySuite.Geometries.Coordinate)
        If pile Is Nothing OrElse pile._elementBridgePoint Is Nothing OrElse
           Not IsPositiveFinite(pile.Width) OrElse Not IsFinite(pile.Rotation) Then Return Nothing
        Dim center = pile._elementBridgePoint.CenterTopPoint
        If Not IsFiniteVector(center) Then Return Nothing
        Dim half = pile.Width / 2
        Dim cosine = Math.Cos(pile.Rotation)
        Dim sine = Math.Sin(pile.Rotation)
        Dim result = New List(Of NetTopologySuite.Geometries.Coordinate)()
        For Each coordinate In {New Double() {-half, -half},
                                New Double() {half, -half},
                                New Double() {half, half},
                                New Double() {-half, half}}
            result.Add(New NetTopologySuite.Geometries.Coordinate(
                           center.X + coordinate(0) * cosine - coordinate(1) * sine,
                           center.Y + coordinate(0) * sine + coordinate(1) * cosine))
        Next
        Return result
    End Function

    ''' <summary>
    ''' World-coordinate version of ContainsLocalCircle that ignores Z. The clearance is the
    ''' boundary distance when the center is covered and the negative outside distance otherwise,
    ''' with the same tolerance added.
    ''' </summary>
    Private Shared Function ContainsCircle(ByVal base As PileBaseFootprint,
                                           ByVal center As Vector3D,
                                           ByVal radius As Double) As Boolean
        If base Is Nothing OrElse Not IsFiniteVector(center) OrElse Not IsPositiveFinite(radius) Then Return False
        Dim point = New NetTopologySuite.Geometries.Coordinate(center.X, center.Y)
        If base.CircleCenter IsNot Nothing Then Return Distance(point, base.CircleCenter) + radius <= base.CircleRadius + PileFootprintTolerance
        If base.Polygon Is Nothing Then Return False
        Dim geometry = FootprintFactory.CreatePoint(point)
        Dim boundaryDistance = base.Polygon.Boundary.Distance(geometry)
        Return radius <= (If(base.Polygon.Covers(geometry), boundaryDistance,
                            -base.Polygon.Distance(geometry))) + PileFootprintTolerance
    End Function

    ''' <summary>
    ''' For a circular base, every corner must lie within the radius plus tolerance. For example, a
    ''' square of half-width 0.3 centred in a circle of radius 0.5 has corners 0.424 away and
    ''' passes. For a polygon, the base grown outward by the tolerance must cover the square.
    ''' </summary>
    Private Shared Function ContainsSquare(ByVal base As PileBaseFootprint,
                                           ByVal corners As List(Of NetTopologySuite.Geometries.Coordinate)) As Boolean
        If base Is Nothing OrElse corners Is Nothing OrElse corners.Count <> 4 Then Return False
        If base.CircleCenter IsNot Nothing Then Return corners.All(Function(corner) Distance(corner, base.CircleCenter) <= base.CircleRadius + PileFootprintTolerance)
        If base.Polygon Is Nothing Then Return False
        Dim ring = New List(Of NetTopologySuite.Geometries.Coordinate)(corners)
        ring.Add(corners(0).Copy())
        Dim geometry = FootprintFactory.CreatePolygon(ring.ToArray())
        Return geometry.IsValid AndAlso
            base.Polygon.Buffer(PileFootprintTolerance).Covers(geometry)
    End Function

    Private Shared Function Distance(ByVal first As NetTopologySuite.Geometries.Coordinate,
                                     ByVal second As NetTopologySuite.Geometries.Coordinate) As Double
        Dim deltaX = first.X - second.X
        Dim deltaY = first.Y - second.Y
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

    ''' <summary>
    ''' Requires more than three points, each with finite coordinates and offsets, so at least four.
    ''' </summary>
    Private Shared Function HasPrimaryModel(ByVal points As PointsCollections) As Boolean
        Return points IsNot Nothing AndAlso HasFinitePoints(points.ListPointModel)
    End Function

    Private Shared Function HasSecondaryModel(ByVal points As PointsCollections) As Boolean
        Return points IsNot Nothing AndAlso HasFinitePoints(points.ListPointSecondModel)
    End Function

    Private Shared Function HasFinitePoints(ByVal points As Dictionary(Of Integer, PointStructure)) As Boolean
        Return points IsNot Nothing AndAlso points.Count > 3 AndAlso HasFiniteBearingPoints(points)
    End Function

    ''' <summary>
    ''' The looser test for SubFermenters: at least three points, all finite, in the primary or
    ''' secondary set.
    ''' </summary>
    Private Shared Function HasBearingPrimaryModel(ByVal points As PointsCollections) As Boolean
        Return points IsNot Nothing AndAlso HasFiniteBearingPoints(points.ListPointModel)
    End Function

    Private Shared Function HasBearingSecondaryModel(ByVal points As PointsCollections) As Boolean
        Return points IsNot Nothing AndAlso HasFiniteBearingPoints(points.ListPointSecondModel)
    End Function

    ''' <summary>
    ''' A Nothing or short dictionary, or any Nothing point, fails the test. Offsets dx, dy and dz
    ''' are checked alongside the coordinates because they are used to derive bottom points.
    ''' </summary>
    Private Shared Function HasFiniteBearingPoints(ByVal points As Dictionary(Of Integer, PointStructure)) As Boolean
        If points Is Nothing OrElse points.Count < 3 Then Return False
        For Each point In points.Values
            If point Is Nothing OrElse
               Not IsFinite(point.X) OrElse
               Not IsFinite(point.Y) OrElse
               Not IsFinite(point.Z) OrElse
               Not IsFinite(point.dx) OrElse
               Not IsFinite(point.dy) OrElse
               Not IsFinite(point.dz) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Non-Custom racks need the four-point model test. Custom racks need at least three finite
    ''' points, and their custom geometry must also pass Validate without throwing.
    ''' </summary>
    Friend Shared Function HasDrawableRackModel(ByVal value As RackPillar) As Boolean
        If value Is Nothing OrElse value._elementBridgePoint Is Nothing OrElse
           value._elementBridgePoint.ListPointModel Is Nothing Then Return False
        If value.RackType <> RackPillar.TypeRack.Custom Then Return HasFinitePoints(value._elementBridgePoint.ListPointModel)
        If value._elementBridgePoint.ListPointModel.Count < 3 Then Return False
        For Each point In value._elementBridgePoint.ListPointModel.Values
            If point Is Nothing OrElse
               Not IsFinite(point.X) OrElse
               Not IsFinite(point.Y) OrElse
               Not IsFinite(point.Z) OrElse
               Not IsFinite(point.dx) OrElse
               Not IsFinite(point.dy) OrElse
               Not IsFinite(point.dz) Then Return False
        Next
        Try
            BridgeCustomRackGeometry.Validate(value.CustomGeometry)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Besides finite top, bottom and axis points, the axis start and end must differ so the pile
    ''' has a direction.
    ''' </summary>
    Private Shared Function HasValidPilePoints(ByVal points As PointsCollections) As Boolean
        Return points IsNot Nothing AndAlso
            IsFiniteVector(points.CenterTopPoint) AndAlso
            IsFiniteVector(points.CenterBottomPoint) AndAlso
            IsFiniteVector(points.StartAxisPoint) AndAlso
            IsFiniteVector(points.EndAxisPoint) AndAlso
            (points.StartAxisPoint - points.EndAxisPoint).Length > 0
    End Function

    Private Shared Function IsFiniteVector(ByVal point As Vector3D) As Boolean
        Return IsFinite(point.X) AndAlso IsFinite(point.Y) AndAlso IsFinite(point.Z)
    End Function

    Private Shared Function IsPositiveFinite(ByVal value As Double) As Boolean
        Return IsFinite(value) AndAlso value > 0
    End Function

    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' HasPrimaryModel runs first, which ensures ListPointModel is present before HasDrawableCode
    ''' walks its values.
    ''' </summary>
    Private Shared Function HasDrawableCodes(ByVal points As PointsCollections,
                                             ByVal firstCode As String,
                                             ByVal secondCode As String) As Boolean
        If Not HasPrimaryModel(points) Then Return False
        Return HasDrawableCode(points.ListPointModel, firstCode) AndAlso
            HasDrawableCode(points.ListPointModel, secondCode)
    End Function

    Private Shared Function HasDrawableSecondaryCodes(ByVal points As PointsCollections,
                                                      ByVal firstCode As String,
                                                      ByVal secondCode As String) As Boolean
        If Not HasSecondaryModel(points) Then Return False
        Return HasDrawableCode(points.ListPointSecondModel, firstCode) AndAlso
            HasDrawableCode(points.ListPointSecondModel, secondCode)
    End Function

    ''' <summary>
    ''' Matches the code with the Like operator and accepts a point only when both X and Y are
    ''' nonzero. A code point lying at X = 0 or Y = 0 therefore counts as not drawable.
    ''' </summary>
    Private Shared Function HasDrawableCode(ByVal points As Dictionary(Of Integer, PointStructure),
                                            ByVal code As String) As Boolean
        For Each point In points.Values
            If point IsNot Nothing AndAlso
               point.Code Like code AndAlso point.X <> 0 AndAlso point.Y <> 0 Then Return True
        Next
        Return False
    End Function

End Class
