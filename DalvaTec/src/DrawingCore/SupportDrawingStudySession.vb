Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace DrawingCore

    ''' <summary>
    ''' Сессия универсального чертежа опоры.
    ''' </summary>
    Public NotInheritable Class SupportDrawingStudySession
        ''' <summary>
        ''' Both view ids are fixed: SetView and ValidateSettingsIdentity accept a view only when
        ''' its ViewId equals one of these two ordinal strings and its Kind matches the one tied to
        ''' that id.
        ''' </summary>
        Private Const FrontViewId As String = "support-front"
        Private Const SectionViewId As String = "support-section"

        ''' <summary>
        ''' CreateFittedViews fits geometry to the smaller of each zone/fitted pair, so with these
        ''' values the usable area is 125 mm wide and 185 mm high.
        ''' </summary>
        Private Const ViewZoneWidthMm As Double = 150.0R
        Private Const ViewZoneHeightMm As Double = 220.0R
        Private Const FittedGeometryWidthMm As Double = 125.0R
        Private Const FittedGeometryHeightMm As Double = 185.0R
        ''' <summary>
        ''' Paper X of each zone centre and the shared paper Y. CreateFittedViews offsets from these
        ''' centres by the scaled geometry centre.
        ''' </summary>
        Private Const FrontZoneCenterXmm As Double = 95.0R
        Private Const SectionZoneCenterXmm As Double = 300.0R
        Private Const ZoneCenterYmm As Double = 148.5R
        ''' <summary>
        ''' Not ReadOnly because ApplySettings swaps in a new session built from the settings.
        ''' Document, Freshness and Refresh all read through whichever session is current.
        ''' </summary>
        Private association As DrawingAssociationSession
        ''' <summary>
        ''' One display per model binding, in snapshot order. The list is only ever changed in place
        ''' (by index, or Clear and AddRange), so displaysView, which wraps this same list, always
        ''' shows current values.
        ''' </summary>
        Private ReadOnly displaysValue As List(Of SupportElementDisplay)
        Private ReadOnly displaysView As ReadOnlyCollection(Of SupportElementDisplay)
        ''' <summary>
        ''' Built once in the constructor, sorted by group key. Each group's binding ids are sorted
        ''' as well. ApplySettings does not rebuild it, so groups keep the constructor's membership.
        ''' </summary>
        Private ReadOnly groupDefinitions As List(Of GroupDefinition)
        ''' <summary>
        ''' Visibility is tracked here, apart from the association document. Every dimension id gets
        ''' an entry, False at first. CaptureSettings expects an entry for each document dimension.
        ''' </summary>
        Private ReadOnly dimensionVisibilityValue As Dictionary(Of String, Boolean)
        Private frontViewValue As SupportViewDefinition
        Private sectionViewValue As SupportViewDefinition
        Private titleFieldsValue As CubeDrawingTitleFields
        Private showHiddenLinesValue As Boolean
        ''' <summary>
        ''' Создаёт сессию из подтверждённого снимка и параметров стиля.
        ''' </summary>
        ''' <param name="capture">Подтверждённый снимок опоры.</param>
        ''' <param name="style">Параметры стиля чертежа.</param>
        Public Sub New(ByVal capture As SourceCapture, ByVal style As CubeDrawingStyle)
            ' Every argument check and every derived structure is finished before association is
            ' assigned, so a failure leaves no half-built session.
            If capture Is Nothing Then
                Throw New ArgumentNullException(NameOf(capture))
            End If
            If style Is Nothing Then
                Throw New ArgumentNullException(NameOf(style))
            End If
            ' ValidateModels keeps only Model-representation elements and ensures each has
            ' triangles and a unique RawElementId. That uniqueness is what lets RawElementId serve
            ' directly as the binding id below.
            Dim modelSnapshots As List(Of SourceElementSnapshot) = ValidateModels(capture, NameOf(capture))
            Dim bindings As New List(Of SourceElementBinding)()
            Dim dimensions As New List(Of DrawingDimensionIntent)()
            displaysValue = New List(Of SupportElementDisplay)()
            Dim groupKeys As New Dictionary(Of String, List(Of String))(StringComparer.Ordinal)
            Dim groupCaptions As New Dictionary(Of String, String)(StringComparer.Ordinal)
            For Each snapshot As SourceElementSnapshot In modelSnapshots
                Dim bindingId As String = snapshot.Reference.RawElementId
                bindings.Add(New SourceElementBinding(bindingId, snapshot.Reference))
                ' New elements start with both IncludeInSection and AllowCut set to True. This
                ' constructor overload sets no hatch.
                displaysValue.Add(New SupportElementDisplay(bindingId, True, True))
                ' Several logical kinds can map to one group key. The caption is stored only when
                ' the key is first seen, and later members are appended to the existing list.
                Dim groupInfo As String() = ResolveGroupInfo(snapshot.Reference.LogicalKind)
                Dim bindingIds As List(Of String) = Nothing
                If Not groupKeys.TryGetValue(groupInfo(0), bindingIds) Then
                    bindingIds = New List(Of String)()
                    groupKeys.Add(groupInfo(0), bindingIds)
                    groupCaptions.Add(groupInfo(0), groupInfo(1))
                End If
                bindingIds.Add(bindingId)
                ' Each model gets two dimensions, one for its X extent and one for its Z extent,
                ' each spanning its Minimum to its Maximum feature. For binding "e7" the ids are
                ' "front:X:e7" and "front:Z:e7", so ids stay unique because binding ids are.
                dimensions.Add(CreateDimension("front:X:" & bindingId, bindingId, SemanticAxis.X))
                dimensions.Add(CreateDimension("front:Z:" & bindingId, bindingId, SemanticAxis.Z))
            Next
            displaysView = New ReadOnlyCollection(Of SupportElementDisplay)(displaysValue)
            ' Group keys are sorted ordinally, so Groups lists them in a stable order, for example
            ' "grillages" before "other:…" before "piles".
            groupDefinitions =
                Enumerable.
                    OrderBy(Of String, String)(groupKeys.Keys, Function(groupKey As String) groupKey, StringComparer.Ordinal).
                    Select(
                        Function(groupKey As String) As GroupDefinition
                            ' The in-place sort runs inside Select. ToList forces it to happen
                            ' exactly once per key, before GroupDefinition copies the ids.
                            groupKeys(groupKey).Sort(StringComparer.Ordinal)
                            Return New GroupDefinition(groupKey, groupCaptions(groupKey), groupKeys(groupKey))
                        End Function).
                    ToList()
            ' The starting document is not kept as built. The session is created from the engine's
            ' proposed document, and the constructor fails when the plan reports CanApply as
            ' False.
            Dim refresh As RefreshPlan = DrawingAssociationEngine.PlanRefresh(
                New DrawingAssociationDocument(capture, bindings, dimensions, style), capture)
            If Not refresh.CanApply Then
                Throw New ArgumentException("Исходная геометрия опоры не образует корректный связанный чертёж.", NameOf(capture))
            End If
            ' The session records the capture's snapshot generation and source revision. Refresh
            ' and ApplySettings later compare against or carry forward these values.
            association = New DrawingAssociationSession(
                refresh.ProposedDocument,
                capture.SnapshotGeneration,
                capture.SourceRevision)
            dimensionVisibilityValue = New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
            ' Visibility keys come from the proposed document's dimensions, not from the local
            ' list built above.
            For Each dimension As DrawingDimensionIntent In association.Document.Dimensions
                dimensionVisibilityValue.Add(dimension.DimensionId, False)
            Next
            ' The initial section plane is at local Y = 0. Both views share one scale chosen from
            ' the X/Z extent of the model triangles.
            Dim views As IReadOnlyList(Of SupportViewDefinition) = CreateFittedViews(capture, 0.0R)
            frontViewValue = views(0)
            sectionViewValue = views(1)
            ' Placeholder title fields. They are replaced only through SetTitleFields or
            ' ApplySettings.
            titleFieldsValue = New CubeDrawingTitleFields("IB.DC.0001", "", "Материал не задан", "MIROBEX")
        End Sub

        ''' <summary>
        ''' Текущий проектный документ.
        ''' </summary>
        Public ReadOnly Property Document As DrawingAssociationDocument
            Get
                ' Always reads the current association session, so the value changes after
                ' ApplySettings replaces it.
                Return association.Document
            End Get
        End Property

        ''' <summary>
        ''' Вид SB1.
        ''' </summary>
        Public ReadOnly Property FrontView As SupportViewDefinition
            Get
                Return frontViewValue
            End Get
        End Property

        ''' <summary>
        ''' Вид SB2.
        ''' </summary>
        Public ReadOnly Property SectionView As SupportViewDefinition
            Get
                Return sectionViewValue
            End Get
        End Property

        ''' <summary>
        ''' Настройки видимости и косого штриха.
        ''' </summary>
        Public ReadOnly Property Displays As IReadOnlyList(Of SupportElementDisplay)
            Get
                ' A read-only wrapper over the live list. Callers see later changes but cannot add
                ' or remove entries.
                Return displaysView
            End Get
        End Property

        ''' <summary>
        ''' Поля основной надписи.
        ''' </summary>
        Public ReadOnly Property TitleFields As CubeDrawingTitleFields
            Get
                Return titleFieldsValue
            End Get
        End Property

        ''' <summary>
        ''' Показывает невидимые рёбра SB1.
        ''' </summary>
        Public Property ShowHiddenLines As Boolean
            Get
                Return showHiddenLinesValue
            End Get
            Set(ByVal value As Boolean)
                showHiddenLinesValue = value
            End Set
        End Property

        ''' <summary>
        ''' Состояние видимости и штриха по исходным группам опоры.
        ''' </summary>
        Public ReadOnly Property Groups As IReadOnlyList(Of SupportDisplayGroup)
            Get
                ' Rebuilt on every read from the current displays, so group flags always reflect
                ' the latest SetDisplay, SetGroupDisplay or ApplySettings.
                Dim result As New List(Of SupportDisplayGroup)()
                For Each group As GroupDefinition In groupDefinitions
                    Dim groupDisplays As List(Of SupportElementDisplay) =
                        displaysValue.
                        Where(Function(display As SupportElementDisplay) group.BindingIds.Contains(display.BindingId)).
                        ToList()
                    ' Each flag is True or False only when all members agree, and Nothing when
                    ' they differ. For example, a group of three piles with IncludeInSection True,
                    ' True, False reports IncludeInSection as Nothing.
                    result.Add(New SupportDisplayGroup(
                        group.GroupKey,
                        group.Caption,
                        group.BindingIds,
                        AggregateFlag(groupDisplays.Select(Function(display As SupportElementDisplay) display.IncludeInSection)),
                        AggregateFlag(groupDisplays.Select(Function(display As SupportElementDisplay) display.AllowCut))))
                Next
                Return New ReadOnlyCollection(Of SupportDisplayGroup)(result)
            End Get
        End Property

        ''' <summary>
        ''' Актуальность ранее сохранённых ссылок.
        ''' </summary>
        Public ReadOnly Property Freshness As AssociationFreshness
            Get
                Return association.Freshness
            End Get
        End Property

        ''' <summary>
        ''' Признак разрешения вывода; сессия вывод не разрешает.
        ''' </summary>
        Public ReadOnly Property CanExport As Boolean
            Get
                ' A constant False, whatever the session's state.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Применяет очередной снимок с контролем состава моделей.
        ''' </summary>
        ''' <param name="capture">Подтверждённый очередной снимок опоры.</param>
        ''' <returns>План обновления связанного документа.</returns>
        Public Function Refresh(ByVal capture As SourceCapture) As RefreshPlan
            If capture Is Nothing Then
                Throw New ArgumentNullException(NameOf(capture))
            End If
            Try
                ' Model validation runs inside the try, so a capture with a duplicate id, an empty
                ' model or no models at all comes back as a failed plan, not an exception.
                Dim modelSnapshots As List(Of SourceElementSnapshot) = ValidateModels(capture, NameOf(capture))
                Dim capturedBindings As HashSet(Of String) =
                    New HashSet(Of String)(StringComparer.Ordinal)
                For Each binding As SourceElementBinding In Document.Bindings
                    capturedBindings.Add(binding.BindingId)
                Next
                ' Ids are unique on both sides, so equal counts plus every new id already being
                ' bound means the two sets are identical. One model added, removed or renamed
                ' fails this test.
                If modelSnapshots.Count <> capturedBindings.Count OrElse
                   modelSnapshots.Exists(Function(item As SourceElementSnapshot) Not capturedBindings.Contains(item.Reference.RawElementId)) Then
                    ' On a composition change the new generation and revision are recorded. The
                    ' returned plan carries the unchanged current document and cannot be applied.
                    association.MarkSourceChanged(capture.SnapshotGeneration, capture.SourceRevision)
                    Return Failed("Состав моделей опоры изменился и требует проверки.")
                End If
                ' Only a capture with the same set of models is passed on to the session's own
                ' refresh.
                Return association.Refresh(capture)
            Catch ex As Exception
                ' When validation throws, the session is marked changed with no generation or
                ' revision, and the exception text is appended to the failure message.
                association.MarkSourceChanged(Nothing, Nothing)
                Return Failed("Не удалось проверить снимок опоры: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Явно помечает известный исходный чертёж устаревшим.
        ''' </summary>
        Public Sub MarkSourceChanged()
            ' Passes no generation or revision, just like the failure path in Refresh.
            association.MarkSourceChanged(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Обновляет тип, положение или масштаб вида через доменный объект.
        ''' </summary>
        ''' <param name="view">Новые проектные данные вида.</param>
        Public Sub SetView(ByVal view As SupportViewDefinition)
            If view Is Nothing Then
                Throw New ArgumentNullException(NameOf(view))
            End If
            ' Only the two known ids are accepted, and a view may not change its Kind. Position,
            ' scale and section plane pass through without checks.
            If String.Equals(view.ViewId, FrontViewId, StringComparison.Ordinal) Then
                If view.Kind <> SupportViewKind.Front Then
                    Throw New ArgumentException("Тип главного вида изменять нельзя.", NameOf(view))
                End If
                frontViewValue = view
            ElseIf String.Equals(view.ViewId, SectionViewId, StringComparison.Ordinal) Then
                If view.Kind <> SupportViewKind.Section Then
                    Throw New ArgumentException("Тип сечения изменять нельзя.", NameOf(view))
                End If
                sectionViewValue = view
            Else
                Throw New ArgumentException("Вид не принадлежит исследованию опоры.", NameOf(view))
            End If
        End Sub

        ''' <summary>
        ''' Задаёт разрешение элемента на участие и на штриховку сечения.
        ''' </summary>
        ''' <param name="bindingId">Идентификатор исходной привязки.</param>
        ''' <param name="includeInSection">Признак участия элемента в штриховке сечения.</param>
        ''' <param name="allowCut">Признак тела сечения.</param>
        Public Sub SetDisplay(ByVal bindingId As String, ByVal includeInSection As Boolean, ByVal allowCut As Boolean)
            ' Searches linearly for the first display with this ordinal id. Binding ids are
            ' unique, so at most one entry matches.
            Dim id As String = ContractValidation.RequiredText(bindingId, NameOf(bindingId))
            For index As Integer = 0 To displaysValue.Count - 1
                If String.Equals(displaysValue(index).BindingId, id, StringComparison.Ordinal) Then
                    Dim current As SupportElementDisplay = displaysValue(index)
                    ' Displays are replaced, not mutated, and both hatch values are carried over
                    ' so that only the two flags change.
                    displaysValue(index) = New SupportElementDisplay(
                        id,
                        includeInSection,
                        allowCut,
                        current.BaseHatch,
                        current.SectionHatchOverride)
                    Return
                End If
            Next
            Throw New ArgumentException("Элемент опоры не найден.", NameOf(bindingId))
        End Sub

        ''' <summary>
        ''' Задаёт видимость и тело сечения для всех исходных привязок группы.
        ''' </summary>
        ''' <param name="groupKey">Ключ логической группы опоры.</param>
        ''' <param name="includeInSection">Признак участия показанных элементов в штриховке сечения.</param>
        ''' <param name="allowCut">Признак тела сечения.</param>
        Public Sub SetGroupDisplay(
            ByVal groupKey As String,
            ByVal includeInSection As Boolean?,
            ByVal allowCut As Boolean?)
            ' A Nothing flag leaves each element's own value alone. For example, includeInSection
            ' = False with allowCut = Nothing clears inclusion for every member while each keeps
            ' its own AllowCut.
            Dim key As String = ContractValidation.RequiredText(groupKey, NameOf(groupKey))
            Dim group As GroupDefinition = groupDefinitions.FirstOrDefault(
                Function(item As GroupDefinition)
                    Return String.Equals(item.GroupKey, key, StringComparison.Ordinal)
                End Function)
            If group Is Nothing Then
                Throw New ArgumentException("Группа элементов опоры не найдена.", NameOf(groupKey))
            End If
            ' A HashSet turns the membership test inside the loop into a constant-time lookup.
            ' Matching is ordinal, like everywhere else.
            Dim bindingIds As New HashSet(Of String)(group.BindingIds, StringComparer.Ordinal)
            For index As Integer = 0 To displaysValue.Count - 1
                Dim current As SupportElementDisplay = displaysValue(index)
                If bindingIds.Contains(current.BindingId) Then
                    displaysValue(index) = New SupportElementDisplay(
                        current.BindingId,
                        If(includeInSection.HasValue, includeInSection.Value, current.IncludeInSection),
                        If(allowCut.HasValue, allowCut.Value, current.AllowCut),
                        current.BaseHatch,
                        current.SectionHatchOverride)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Применяет настройку штриха к выбранным привязкам.
        ''' </summary>
        ''' <param name="bindingIds">Идентификаторы исходных привязок.</param>
        ''' <param name="hatch">Настраиваемые значения штриховки.</param>
        ''' <param name="localOverride">Признак локального переопределения.</param>
        Public Sub SetHatch(ByVal bindingIds As IEnumerable(Of String), ByVal hatch As SupportHatchSettings, ByVal localOverride As Boolean)
            If bindingIds Is Nothing Then
                Throw New ArgumentNullException(NameOf(bindingIds))
            End If
            ' Every id is checked before any display changes, so one unknown id rejects the whole
            ' call without a partial update. Duplicate ids collapse into one. An empty sequence
            ' changes nothing.
            Dim selectedIds As New HashSet(Of String)(StringComparer.Ordinal)
            For Each item As String In bindingIds
                Dim id As String = ContractValidation.RequiredText(item, NameOf(bindingIds))
                If Not displaysValue.Any(Function(display As SupportElementDisplay) String.Equals(display.BindingId, id, StringComparison.Ordinal)) Then
                    Throw New ArgumentException("Элемент опоры не найден.", NameOf(bindingIds))
                End If
                selectedIds.Add(id)
            Next
            ' A null hatch is allowed only with localOverride, where it is stored as the section
            ' override. Replacing the base hatch always requires a value.
            If Not localOverride AndAlso hatch Is Nothing Then
                Throw New ArgumentNullException(NameOf(hatch))
            End If
            For index As Integer = 0 To displaysValue.Count - 1
                Dim current As SupportElementDisplay = displaysValue(index)
                If selectedIds.Contains(current.BindingId) Then
                    ' localOverride decides which of the two hatch slots takes the new value. The
                    ' other slot keeps its current content.
                    displaysValue(index) = New SupportElementDisplay(
                        current.BindingId,
                        current.IncludeInSection,
                        current.AllowCut,
                        If(localOverride, current.BaseHatch, hatch),
                        If(localOverride, hatch, current.SectionHatchOverride))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Применяет параметры оформления к доменным объектам чертежа.
        ''' </summary>
        ''' <param name="style">Новые параметры стиля.</param>
        Public Sub SetStyle(ByVal style As CubeDrawingStyle)
            ' Style lives on the association document, unlike title fields, views and displays,
            ' which are held in this class.
            association.SetStyle(style)
        End Sub

        ''' <summary>
        ''' Применяет поля основной надписи.
        ''' </summary>
        ''' <param name="titleFields">Новые проектные поля основной надписи.</param>
        Public Sub SetTitleFields(ByVal titleFields As CubeDrawingTitleFields)
            If titleFields Is Nothing Then
                Throw New ArgumentNullException(NameOf(titleFields))
            End If
            titleFieldsValue = titleFields
        End Sub

        ''' <summary>
        ''' Задаёт видимость готового измерения.
        ''' </summary>
        ''' <param name="dimensionId">Стабильный идентификатор измерения.</param>
        ''' <param name="visible">Признак вывода измерения.</param>
        Public Sub SetDimensionVisible(ByVal dimensionId As String, ByVal visible As Boolean)
            ' Only ids created with the document are known. An unknown id throws and does not add
            ' a new entry.
            Dim id As String = ContractValidation.RequiredText(dimensionId, NameOf(dimensionId))
            If Not dimensionVisibilityValue.ContainsKey(id) Then
                Throw New ArgumentException("Размер не найден.", NameOf(dimensionId))
            End If
            dimensionVisibilityValue(id) = visible
        End Sub

        ''' <summary>
        ''' Возвращает видимость готового измерения.
        ''' </summary>
        ''' <param name="dimensionId">Стабильный идентификатор измерения.</param>
        ''' <returns>Признак вывода измерения.</returns>
        Public Function IsDimensionVisible(ByVal dimensionId As String) As Boolean
            Dim id As String = ContractValidation.RequiredText(dimensionId, NameOf(dimensionId))
            Dim visible As Boolean
            ' Lookup is ordinal, like the dictionary comparer, so ids differing only in letter
            ' case count as different dimensions.
            If Not dimensionVisibilityValue.TryGetValue(id, visible) Then
                Throw New ArgumentException("Размер не найден.", NameOf(dimensionId))
            End If
            Return visible
        End Function

        ''' <summary>
        ''' Обновляет ручной смещённый текст размера по одной оси.
        ''' </summary>
        ''' <param name="dimensionId">Стабильный идентификатор измерения.</param>
        ''' <param name="offset">Смещение в миллиметрах бумаги.</param>
        Public Sub SetDimensionOffset(ByVal dimensionId As String, ByVal offset As PaperPoint2)
            ' The offset is stored on the document's dimension intent, not locally.
            ' CaptureSettings reads it back as PaperManualOffset.
            association.SetDimensionOffset(dimensionId, offset)
        End Sub

        ''' <summary>
        ''' Извлекает проектные настройки опоры.
        ''' </summary>
        ''' <returns>Настройки для последующего применения к связанному снимку.</returns>
        Public Function CaptureSettings() As SupportDrawingSettings
            ' Captures the identity of each bound source element, in binding order.
            ' ValidateSettingsIdentity later matches these against the current bindings by
            ' RawElementId.
            Dim references As New List(Of SourceElementReference)()
            For Each binding As SourceElementBinding In Document.Bindings
                references.Add(binding.Reference)
            Next

            Dim dimensions As New List(Of SupportDimensionSettings)()
            For Each dimension As DrawingDimensionIntent In Document.Dimensions
                ' Pairs each document dimension with its local visibility and its stored manual
                ' offset. The indexer throws if a document dimension has no visibility entry.
                dimensions.Add(New SupportDimensionSettings(
                    dimension.DimensionId,
                    dimensionVisibilityValue(dimension.DimensionId),
                    dimension.PaperManualOffset))
            Next

            ' displaysValue is passed in directly. ApplySettings copies settings.Displays before
            ' clearing the list, so passing back settings captured from this session still works.
            Return New SupportDrawingSettings(
                Document.LastKnownCapture.Scope,
                references,
                frontViewValue,
                sectionViewValue,
                displaysValue,
                dimensions,
                Document.Style,
                titleFieldsValue,
                showHiddenLinesValue)
        End Function
        ''' <summary>
        ''' Применяет проверенные настройки и проверяет синхронно обновляемые привязки.
        ''' </summary>
        ''' <param name="settings">Настройки для текущей опоры.</param>
        Public Sub ApplySettings(ByVal settings As SupportDrawingSettings)
            If settings Is Nothing Then
                Throw New ArgumentNullException(NameOf(settings))
            End If
            Dim current As DrawingAssociationDocument = Document
            ' Scope, views, references, displays and dimension ids are all checked before anything
            ' is built. A mismatch throws and leaves the session unchanged.
            ValidateSettingsIdentity(settings, current)

            ' Add throws on a repeated DimensionId. With the count equality and membership already
            ' checked, every current dimension then has exactly one setting, so the lookup at 443
            ' cannot miss.
            Dim dimensionSettings As New Dictionary(Of String, SupportDimensionSettings)(StringComparer.Ordinal)
            For Each item As SupportDimensionSettings In settings.DimensionSettings
                dimensionSettings.Add(item.DimensionId, item)
            Next

            Dim updatedDimensions As New List(Of DrawingDimensionIntent)()
            For Each dimension As DrawingDimensionIntent In current.Dimensions
                Dim item As SupportDimensionSettings = dimensionSettings(dimension.DimensionId)
                ' Features are kept from the current dimension. Only the manual offset comes from
                ' the settings, and the last argument is reset to 0, as in CreateDimension.
                updatedDimensions.Add(New DrawingDimensionIntent(
                    dimension.DimensionId,
                    dimension.FirstFeature,
                    dimension.SecondFeature,
                    item.Offset,
                    0.0R))
            Next

            ' The candidate document reuses the last known capture and bindings with the settings'
            ' style. It is planned against that same capture, so only style and offsets can make
            ' it fail.
            Dim refresh As RefreshPlan = DrawingAssociationEngine.PlanRefresh(
                New DrawingAssociationDocument(
                    current.LastKnownCapture,
                    current.Bindings,
                    updatedDimensions,
                    settings.Style),
                current.LastKnownCapture)
            If Not refresh.CanApply Then
                Throw New ArgumentException("Настройки нельзя применить к текущей геометрии опоры.", NameOf(settings))
            End If
            ' Freshness is read before the new session exists. A session created from observed
            ' values alone would not remember an earlier MarkSourceChanged.
            Dim wasStale As Boolean = Freshness = AssociationFreshness.Stale

            Dim session As New DrawingAssociationSession(
                refresh.ProposedDocument,
                association.ObservedSnapshotGeneration,
                association.ObservedSourceRevision)
            ' Re-marking keeps a stale drawing stale after applying settings. Otherwise loading
            ' settings could hide a source change.
            If wasStale Then
                session.MarkSourceChanged(Nothing, Nothing)
            End If

            ' Copying first keeps the values even when settings.Displays reads from this same
            ' list, which would otherwise be emptied at 481.
            Dim newDisplays As New List(Of SupportElementDisplay)(settings.Displays)
            Dim newDimensionVisibility As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
            For Each item As SupportDimensionSettings In settings.DimensionSettings
                newDimensionVisibility.Add(item.DimensionId, item.Visible)
            Next

            ' All validation and construction are complete at this point. From here on only
            ' assignments run, so the fields change together.
            association = session
            frontViewValue = settings.FrontView
            sectionViewValue = settings.SectionView
            ' Cleared and refilled rather than reassigned: the field is ReadOnly, and displaysView
            ' must keep wrapping this list.
            displaysValue.Clear()
            displaysValue.AddRange(newDisplays)
            dimensionVisibilityValue.Clear()
            For Each item As KeyValuePair(Of String, Boolean) In newDimensionVisibility
                dimensionVisibilityValue.Add(item.Key, item.Value)
            Next
            titleFieldsValue = settings.TitleFields
            showHiddenLinesValue = settings.ShowHiddenLines
        End Sub

        Private Shared Sub ValidateSettingsIdentity(
            ByVal settings As SupportDrawingSettings,
            ByVal currentDocument As DrawingAssociationDocument)
            ' Scope.Matches decides whether the settings belong to this support at all. The finer
            ' checks only run after it passes.
            If Not currentDocument.LastKnownCapture.Scope.Matches(settings.Scope) Then
                Throw New ArgumentException("Настройки относятся к другой опоре.", NameOf(settings))
            End If
            If Not String.Equals(settings.FrontView.ViewId, FrontViewId, StringComparison.Ordinal) OrElse
               settings.FrontView.Kind <> SupportViewKind.Front OrElse
               Not String.Equals(settings.SectionView.ViewId, SectionViewId, StringComparison.Ordinal) OrElse
               settings.SectionView.Kind <> SupportViewKind.Section Then
                Throw New ArgumentException("Настройки содержат несовместимые виды.", NameOf(settings))
            End If
            ' Checking the counts first means the lookup loop below, where every binding finds its
            ' own reference, proves the two sets match. Add at 508 throws on a repeated
            ' RawElementId.
            If settings.References.Count <> currentDocument.Bindings.Count Then
                Throw New ArgumentException("Состав исходных ссылок не совпадает с текущей опорой.", NameOf(settings))
            End If
            Dim referencesByElement As New Dictionary(Of String, SourceElementReference)(StringComparer.Ordinal)
            For Each reference As SourceElementReference In settings.References
                referencesByElement.Add(reference.RawElementId, reference)
            Next

            Dim bindingIds As New HashSet(Of String)(StringComparer.Ordinal)
            For Each binding As SourceElementBinding In currentDocument.Bindings
                Dim reference As SourceElementReference = Nothing
                ' A reference counts as found only if it matches by RawElementId and also passes
                ' ReferenceIdentityEquals. An id present with a different identity is rejected as
                ' well.
                If Not referencesByElement.TryGetValue(binding.Reference.RawElementId, reference) OrElse
                   Not SupportDrawingSettings.ReferenceIdentityEquals(binding.Reference, reference) Then
                    Throw New ArgumentException("Идентичность исходного элемента не совпадает с текущей опорой.", NameOf(settings))
                End If
                bindingIds.Add(binding.BindingId)
            Next

            ' The display count must equal the binding count, and every display id must be a
            ' current binding id.
            If settings.Displays.Count <> bindingIds.Count OrElse
               settings.Displays.Any(Function(display As SupportElementDisplay) Not bindingIds.Contains(display.BindingId)) Then
                Throw New ArgumentException("Настройки отображения должны полностью соответствовать элементам опоры.", NameOf(settings))
            End If
            Dim dimensionIds As New HashSet(Of String)(
                currentDocument.Dimensions.Select(Function(item As DrawingDimensionIntent) item.DimensionId),
                StringComparer.Ordinal)
            ' The same count-and-membership rule applies to dimension settings against the current
            ' document's dimension ids.
            If settings.DimensionSettings.Count <> dimensionIds.Count OrElse
               settings.DimensionSettings.Any(Function(item As SupportDimensionSettings) Not dimensionIds.Contains(item.DimensionId)) Then
                Throw New ArgumentException("Настройки размеров должны полностью соответствовать чертежу опоры.", NameOf(settings))
            End If
        End Sub

        ''' <summary>
        ''' Подбирает стандартный масштаб, не увеличивая геометрию за пределы зоны.
        ''' </summary>
        ''' <param name="widthMetres">Ширина геометрии в метрах модели.</param>
        ''' <param name="heightMetres">Высота геометрии в метрах модели.</param>
        ''' <param name="availableWidthMm">Ширина размещаемой зоны в миллиметрах.</param>
        ''' <param name="availableHeightMm">Высота размещаемой зоны в миллиметрах.</param>
        ''' <returns>Нормализованный масштаб 1/Denominator.</returns>
        Friend Shared Function SelectScaleDenominator(
            ByVal widthMetres As Double,
            ByVal heightMetres As Double,
            ByVal availableWidthMm As Double,
            ByVal availableHeightMm As Double) As Double
            ' Model extents may be zero, for example geometry flat along one axis, but the
            ' available paper sizes must be positive to avoid dividing by zero.
            ValidateExtent(widthMetres, NameOf(widthMetres), True)
            ValidateExtent(heightMetres, NameOf(heightMetres), True)
            ValidateExtent(availableWidthMm, NameOf(availableWidthMm), False)
            ValidateExtent(availableHeightMm, NameOf(availableHeightMm), False)

            ' Metres become millimetres, and the tighter axis decides the scale. A 3 m × 5 m
            ' extent in 125 × 185 mm needs max(24, 27.03) = 27.03.
            Dim requiredDenominator As Double =
                Math.Max(widthMetres * 1000.0R / availableWidthMm,
                         heightMetres * 1000.0R / availableHeightMm)
            Dim standardDenominators As Double() =
                {1.0R, 2.0R, 5.0R, 10.0R, 20.0R, 25.0R, 50.0R, 100.0R,
                 200.0R, 250.0R, 500.0R, 1000.0R, 2000.0R, 2500.0R,
                 5000.0R, 10000.0R}
            ' Returns the first standard denominator not below the required one, so 27.03 gives
            ' 1:50, and a zero extent gives 1:1. The geometry therefore never exceeds the zone.
            For Each denominator As Double In standardDenominators
                If denominator >= requiredDenominator Then
                    Return denominator
                End If
            Next
            ' Beyond the largest standard value the next whole denominator is used. For example,
            ' 2000 m across 125 mm needs 16000, which is returned as is.
            Return Math.Ceiling(requiredDenominator)
        End Function

        ''' <summary>
        ''' Создаёт поперечный и продольный виды по доменному охвату геометрии.
        ''' </summary>
        ''' <param name="capture">Подтверждённый снимок опоры.</param>
        ''' <param name="sectionYMetres">Положение плоскости сечения.</param>
        ''' <returns>SB1 и SB2, совместимые с доменной связанной моделью.</returns>
        Friend Shared Function CreateFittedViews(
            ByVal capture As SourceCapture,
            ByVal sectionYMetres As Double) As IReadOnlyList(Of SupportViewDefinition)
            If capture Is Nothing Then
                Throw New ArgumentNullException(NameOf(capture))
            End If
            ' The section plane position is checked for being finite only. It does not affect the
            ' scale, which depends solely on X and Z.
            ContractValidation.Finite(sectionYMetres, NameOf(sectionYMetres))

            Dim minX As Double = Double.PositiveInfinity
            Dim maxX As Double = Double.NegativeInfinity
            Dim minZ As Double = Double.PositiveInfinity
            Dim maxZ As Double = Double.NegativeInfinity
            ' Only Model elements contribute. Each triangle vertex is first converted to the
            ' capture frame's local coordinates, and local Y is ignored.
            For Each element As SourceElementSnapshot In capture.Elements
                If element.Reference.Representation = SourceRepresentation.Model Then
                    For Each triangle As ModelTriangle In element.Triangles
                        IncludeLocalPoint(capture.Frame.ToLocal(triangle.A), minX, maxX, minZ, maxZ)
                        IncludeLocalPoint(capture.Frame.ToLocal(triangle.B), minX, maxX, minZ, maxZ)
                        IncludeLocalPoint(capture.Frame.ToLocal(triangle.C), minX, maxX, minZ, maxZ)
                    Next
                End If
            Next
            ' minX is still +∞ only when no model triangle was seen at all.
            If Double.IsInfinity(minX) Then
                Throw New ArgumentException("Снимок не содержит геометрии для размещения видов.", NameOf(capture))
            End If
            ' Clamped at zero so that degenerate extents never reach SelectScaleDenominator as
            ' negative values.
            Dim widthMetres As Double = Math.Max(0.0R, maxX - minX)
            Dim heightMetres As Double = Math.Max(0.0R, maxZ - minZ)
            ' The Math.Min calls pick 125 mm and 185 mm with the current constants. Changing
            ' either pair alters every fitted scale.
            Dim scaleDenominator As Double =
                SelectScaleDenominator(
                    widthMetres,
                    heightMetres,
                    Math.Min(ViewZoneWidthMm, FittedGeometryWidthMm),
                    Math.Min(ViewZoneHeightMm, FittedGeometryHeightMm))
            ' Halving each bound before adding avoids overflow that min + max could hit for
            ' extreme finite values.
            Dim horizontalCenter As Double = minX * 0.5R + maxX * 0.5R
            Dim verticalCenter As Double = minZ * 0.5R + maxZ * 0.5R
            ' The geometry centre in paper millimetres at the chosen scale. A centre at x = 1.5 m
            ' at 1:50 gives 30 mm.
            Dim originX As Double = horizontalCenter * 1000.0R / scaleDenominator
            Dim originY As Double = verticalCenter * 1000.0R / scaleDenominator
            ' Both views share one scale and one vertical placement. X is subtracted and Y added,
            ' so in that example the front view's X is 95 − 30 = 65 and the section view's X is
            ' 300 − 30 = 270.
            Return New ReadOnlyCollection(Of SupportViewDefinition)(
                New List(Of SupportViewDefinition) From {
                    New SupportViewDefinition(
                        FrontViewId,
                        SupportViewKind.Front,
                        New PaperPoint2(FrontZoneCenterXmm - originX, ZoneCenterYmm + originY),
                        scaleDenominator,
                        0.0R),
                    New SupportViewDefinition(
                        SectionViewId,
                        SupportViewKind.Section,
                        New PaperPoint2(SectionZoneCenterXmm - originX, ZoneCenterYmm + originY),
                        scaleDenominator,
                        sectionYMetres)})
        End Function

        ''' <summary>
        ''' Создаёт план неудачного обновления.
        ''' </summary>
        ''' <param name="message">Причина блокировки экспорта.</param>
        ''' <returns>План без применения изменений.</returns>
        Private Function Failed(ByVal message As String) As RefreshPlan
            ' The plan cannot be applied and returns the unchanged current document with a single
            ' Error issue carrying the message.
            Return New RefreshPlan(False, Document, New RefreshIssue() {
                New RefreshIssue(
                    String.Empty,
                    ReferenceResolutionKind.Error,
                    message)})
        End Function

        Private Shared Function ValidateModels(
            ByVal capture As SourceCapture, ByVal parameterName As String) As List(Of SourceElementSnapshot)
            Dim result As New List(Of SourceElementSnapshot)()
            Dim identifiers As New HashSet(Of String)(StringComparer.Ordinal)
            ' Elements of any other representation are skipped here, so they neither count towards
            ' the non-empty rule nor need unique ids.
            For Each element As SourceElementSnapshot In capture.Elements
                If element.Reference.Representation = SourceRepresentation.Model Then
                    If element.Triangles.Count = 0 Then
                        Throw New ArgumentException("Модель опоры не содержит треугольников.", parameterName)
                    End If
                    ' HashSet.Add returns False on a repeat, and any repeated RawElementId rejects
                    ' the whole capture.
                    If Not identifiers.Add(element.Reference.RawElementId) Then
                        Throw New ArgumentException("Идентификатор модели опоры должен быть уникальным.", parameterName)
                    End If
                    result.Add(element)
                End If
            Next
            ' A capture made only of non-model elements is rejected, so callers always receive at
            ' least one model.
            If result.Count = 0 Then
                Throw New ArgumentException("Снимок не содержит моделей опоры.", parameterName)
            End If
            Return result
        End Function

        Private Shared Function CreateDimension(
            ByVal dimensionId As String,
            ByVal bindingId As String,
            ByVal axis As SemanticAxis) As DrawingDimensionIntent
            ' The dimension spans the same binding's Minimum and Maximum on one axis, starting
            ' with a zero manual offset.
            Return New DrawingDimensionIntent(
                dimensionId,
                New SemanticFeatureReference(bindingId, axis, SemanticExtremum.Minimum),
                New SemanticFeatureReference(bindingId, axis, SemanticExtremum.Maximum),
                New PaperPoint2(0.0R, 0.0R),
                0.0R)
        End Function

        ''' <summary>
        ''' Accumulates the X/Z bounding box in place through ByRef. Y is ignored because both
        ''' fitted views project onto X and Z.
        ''' </summary>
        Private Shared Sub IncludeLocalPoint(
            ByVal point As ModelPoint3,
            ByRef minX As Double,
            ByRef maxX As Double,
            ByRef minZ As Double,
            ByRef maxZ As Double)
            minX = Math.Min(minX, point.X)
            maxX = Math.Max(maxX, point.X)
            minZ = Math.Min(minZ, point.Z)
            maxZ = Math.Max(maxZ, point.Z)
        End Sub

        Private Shared Sub ValidateExtent(
            ByVal value As Double,
            ByVal parameterName As String,
            ByVal allowZero As Boolean)
            ContractValidation.Finite(value, parameterName)
            ' AndAlso binds tighter than OrElse, so the rule is: negative values always fail, and
            ' zero fails only when allowZero is False.
            If value < 0.0R OrElse Not allowZero AndAlso value = 0.0R Then
                Throw New ArgumentOutOfRangeException(parameterName)
            End If
        End Sub

        Private Shared Function AggregateFlag(ByVal values As IEnumerable(Of Boolean)) As Boolean?
            ' Materialised once so the enumeration is not repeated. An empty group returns
            ' Nothing, since no common value exists.
            Dim items As Boolean() = values.ToArray()
            If items.Length = 0 OrElse items.Any(Function(value As Boolean) value <> items(0)) Then
                Return Nothing
            End If
            Return items(0)
        End Function

        Private Shared Function ResolveGroupInfo(ByVal logicalKind As String) As String()
            ' Returns the pair (group key, caption), with several kinds mapped to the same key. An
            ' unknown kind such as "modelBeam" gets the key "other:modelBeam" and its own text as
            ' caption.
            Select Case logicalKind
                Case "modelGrillage"
                    Return {"grillages", "Ростверки"}
                Case "modelNozzle"
                    Return {"nozzles", "Насадки"}
                Case "modelPile"
                    Return {"piles", "Сваи"}
                Case "modelPreparation"
                    Return {"preparations", "Подготовки"}
                Case "modelRack"
                    Return {"racks", "Стойки"}
                Case "modelRigel"
                    Return {"rigels", "Ригели"}
                Case "modelSubFermenters", "modelUSubFermenters"
                    Return {"subfermenters", "Подферменники"}
                Case "modelCabinetWall", "modelCabinetWallPlate"
                    Return {"cabinet-walls", "Шкафные стенки"}
                Case "modelLeftHand", "modelLeftHandCornice", "modelRightHand", "modelRightHandCornice"
                    Return {"sloping-wings", "Откосные крылья"}
                Case "modelLeftPostcard", "modelRightPostcard"
                    Return {"return-wings", "Обратные открылки"}
                Case Else
                    Return {"other:" & logicalKind, logicalKind}
            End Select
        End Function

        Private NotInheritable Class GroupDefinition
            Friend Sub New(
                ByVal groupKey As String,
                ByVal caption As String,
                ByVal bindingIds As IEnumerable(Of String))
                Me.GroupKey = groupKey
                Me.Caption = caption
                ' ToList takes a snapshot of the ids in their current sorted order. The read-only
                ' wrapper keeps Groups and SetGroupDisplay from altering membership.
                Me.BindingIds = New ReadOnlyCollection(Of String)(bindingIds.ToList())
            End Sub

            Friend ReadOnly Property GroupKey As String
            Friend ReadOnly Property Caption As String
            Friend ReadOnly Property BindingIds As IReadOnlyList(Of String)
        End Class
    End Class

End Namespace
