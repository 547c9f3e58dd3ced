' Builds a snapshot of which bridge component groups exist in a type-keyed set of structure
' records and checks that the groups they depend on are present and consistent. The presence flags
' are computed once in the constructor, while the monolith and support checks read the stored
' dictionary again when ValidateSupportDependencies runs. That method applies its checks in a
' fixed order and throws on the first failure. Deck layers need deck parameters, beam monolith
' needs beams and a matching set of element types, pillar monolith is refused, and support
' components go through BridgeRotationService's graph and preflight checks.
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class BridgeRebuildPlan

    Private ReadOnly _axis As StructureElement
    Private ReadOnly _objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
    Private ReadOnly _hasUnsupportedPillarMonolith As Boolean

    Private Sub New(axis As StructureElement, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        _axis = axis
        ' A Nothing dictionary becomes an empty one, so HasItems and the Any calls below need no
        ' null checks and every flag simply comes out False.
        _objects = If(objects, New Dictionary(Of StructureElement.typeObject, List(Of StructureElement))())

        Dim deckParameters As BridgeDeckParameters = Nothing
        Dim deckParametersError As String = Nothing
        ' Deck parameters count as present only when the axis has an entity and TryLoadFromAxis
        ' succeeds; the loaded values and error text are discarded here.
        _HasDeckParameters = axis IsNot Nothing AndAlso axis.DWGEntity IsNot Nothing AndAlso
            BridgeDeckParametersStore.TryLoadFromAxis(axis.DWGEntity, deckParameters, deckParametersError)

        _HasDeckLayers = HasItems(StructureElement.typeObject.bridgeDeckLayerModel)
        _HasBeams = HasItems(StructureElement.typeObject.axisBeam)
        _HasBeamMonolith = HasItems(StructureElement.typeObject.axisSiteMonolitBeams) OrElse
            HasItems(StructureElement.typeObject.counterSiteMonolitBeamsTop) OrElse
            HasItems(StructureElement.typeObject.counterSiteMonolitBeamsBottom) OrElse
            HasItems(StructureElement.typeObject.hatchSiteMonolitBeams) OrElse
            HasItems(StructureElement.typeObject.modelSiteMonolitBeams)
        _HasTransitionSlabs = HasItems(StructureElement.typeObject.transitionSlabPlan) OrElse
            HasItems(StructureElement.typeObject.transitionSlabModel) OrElse
            HasItems(StructureElement.typeObject.transitionSlabBeddingModel) OrElse
            HasItems(StructureElement.typeObject.transitionSlabSleeperModel)
        ' Fences are present if any type listed in BridgeFenceBuilder.FenceTypes has at least one
        ' record.
        _HasFences = BridgeFenceBuilder.FenceTypes.Any(AddressOf HasItems)
        _hasUnsupportedPillarMonolith = HasItems(StructureElement.typeObject.axisSiteMonolitPillar) OrElse
            HasItems(StructureElement.typeObject.counterSiteMonolitPillarTop) OrElse
            HasItems(StructureElement.typeObject.counterSiteMonolitPillarBottom) OrElse
            HasItems(StructureElement.typeObject.hatchSiteMonolitPillar) OrElse
            HasItems(StructureElement.typeObject.modelSiteMonolitPillar)
        ' Any key that BridgeRotationService classes as a support component, with a non-empty
        ' list, makes physical supports present.
        _HasPhysicalSupports = _objects.Any(
            Function(pair) BridgeRotationService.IsSupportComponent(pair.Key) AndAlso
                           pair.Value IsNot Nothing AndAlso pair.Value.Count > 0)
    End Sub

    Friend ReadOnly Property HasDeckParameters As Boolean
    Friend ReadOnly Property HasDeckLayers As Boolean
    Friend ReadOnly Property HasBeams As Boolean
    Friend ReadOnly Property HasPhysicalSupports As Boolean
    Friend ReadOnly Property HasBeamMonolith As Boolean
    Friend ReadOnly Property HasTransitionSlabs As Boolean
    Friend ReadOnly Property HasFences As Boolean

    Friend Shared Function Analyze(
        axis As StructureElement,
        objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As BridgeRebuildPlan

        Return New BridgeRebuildPlan(axis, objects)
    End Function

    ''' <summary>
    ''' Beam monolith is checked before the pillar-monolith refusal, so an incomplete beam monolith
    ''' set is reported first even when pillar monolith records also exist.
    ''' </summary>
    Friend Sub ValidateSupportDependencies()
        If HasDeckLayers AndAlso Not HasDeckParameters Then
            Throw New InvalidOperationException("Слои дорожной одежды найдены без параметров мостового полотна.")
        End If

        If HasBeamMonolith Then
            If Not HasBeams Then
                Throw New InvalidOperationException("Участки омоноличивания найдены без балок сооружения.")
            End If
            ValidateMonolithGraph()
        End If

        If _hasUnsupportedPillarMonolith Then
            Throw New InvalidOperationException(
                "Пересчет участков омоноличивания опор пока не поддерживается. " &
                "Удалите или пересоздайте эти элементы вручную.")
        End If

        ValidatePhysicalSupports()
    End Sub

    Friend Sub ValidatePhysicalSupports()
        ' Without support components there is nothing for the rotation service to check, so both
        ' of its calls are skipped.
        If Not HasPhysicalSupports Then Return

        BridgeRotationService.ValidateSupportGraphs(_objects)
        BridgeRotationService.PreflightSupportData(_objects)
    End Sub

    Private Sub ValidateMonolithGraph()
        Dim requiredTypes = {
            StructureElement.typeObject.axisSiteMonolitBeams,
            StructureElement.typeObject.counterSiteMonolitBeamsTop,
            StructureElement.typeObject.counterSiteMonolitBeamsBottom,
            StructureElement.typeObject.modelSiteMonolitBeams}
        ' Monolith elements count as parameterised if the axis entity stores monolith parameters,
        ' or if every record of all four required types carries CellId, MonolithType and
        ' EndPosition keys.
        Dim hasParameters = (_axis IsNot Nothing AndAlso _axis.DWGEntity IsNot Nothing AndAlso
            BridgeMonolithParametersStore.HasParameters(_axis.DWGEntity)) OrElse
            requiredTypes.All(AddressOf HasTypedMonolithItems)
        ' Without parameters the hatch type becomes mandatory and joins the count check; with
        ' parameters hatches are optional but checked separately below.
        Dim countedTypes = If(hasParameters,
            CType(requiredTypes, IEnumerable(Of StructureElement.typeObject)),
            requiredTypes.Concat({StructureElement.typeObject.hatchSiteMonolitBeams}))
        ' -1 marks "not yet set": the first type's count becomes the figure every other type must
        ' equal. Example: 3 axis, 3 top, 3 bottom, 2 model records throw on the model type.
        Dim requiredCount = -1
        For Each type In countedTypes
            If Not HasItems(type) Then
                Throw New InvalidOperationException("Состав участков омоноличивания балок неполон.")
            End If
            If requiredCount < 0 Then
                requiredCount = _objects(type).Count
            ElseIf _objects(type).Count <> requiredCount Then
                Throw New InvalidOperationException("Элементы омоноличивания балок не соответствуют друг другу.")
            End If
        Next
        ' Example: with parameters and four required types at 3 records each, a missing hatch list
        ' passes, while 2 hatch records throw.
        If hasParameters AndAlso HasItems(StructureElement.typeObject.hatchSiteMonolitBeams) AndAlso
           _objects(StructureElement.typeObject.hatchSiteMonolitBeams).Count <> requiredCount Then
            Throw New InvalidOperationException("Элементы омоноличивания балок не соответствуют друг другу.")
        End If
    End Sub

    Private Function HasTypedMonolithItems(type As StructureElement.typeObject) As Boolean
        Return HasItems(type) AndAlso
            _objects(type).All(AddressOf IsTypedMonolithElement)
    End Function

    ''' <summary>
    ''' Keys are matched case-insensitively; empty text, invalid JSON or a non-object root gives
    ''' False instead of an exception, so a bad record just disqualifies its type.
    ''' </summary>
    Private Shared Function IsTypedMonolithElement(data As StructureElement) As Boolean
        If data Is Nothing OrElse String.IsNullOrWhiteSpace(data.KeyParameter) Then
            Return False
        End If

        Try
            Dim parameters = JObject.Parse(data.KeyParameter)
            Return parameters.GetValue("CellId", StringComparison.OrdinalIgnoreCase) IsNot Nothing AndAlso
                   parameters.GetValue("MonolithType", StringComparison.OrdinalIgnoreCase) IsNot Nothing AndAlso
                   parameters.GetValue("EndPosition", StringComparison.OrdinalIgnoreCase) IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A type counts only when its key exists with a non-null list holding at least one record.
    ''' </summary>
    Private Function HasItems(type As StructureElement.typeObject) As Boolean
        Return _objects.ContainsKey(type) AndAlso _objects(type) IsNot Nothing AndAlso _objects(type).Count > 0
    End Function
End Class
