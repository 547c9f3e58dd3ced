' Turns the bridge drawing behind a plan view into a source of supports for a linked drawing. It
' lists pillar axes as supports the user can pick, and for one chosen support it captures the axis
' segment together with world-space triangle geometry of that support's 3D model elements. Both
' paths start from a fixed snapshot of every entity in every block and read each entity's tagged
' record strictly, from either a structured Field layout or a legacy name/value row layout.
' Ambiguous or incomplete records raise InvalidOperationException instead of being skipped.
' Drawing add, modify, remove and update events bump a generation counter and are re-raised;
' Capture embeds that counter so captures of different drawing states can be told apart. Dispose
' detaches the handlers, and GetSupports and Capture throw afterwards.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

''' <summary>
''' Адаптирует текущие типизированные записи Topomatic к минимальному контракту связанного чертежа.
''' </summary>
Friend NotInheritable Class SupportDrawingSourceAdapter
    Implements DrawingCore.ISupportDrawingSource
    Private ReadOnly planView As Topomatic.Cad.View.CadView
    ''' <summary>
    ''' The drawing whose events are subscribed in the constructor; Dispose must detach from this
    ''' same instance.
    ''' </summary>
    Private ReadOnly drawing As Topomatic.Dwg.Drawing
    Private disposedValue As Boolean
    ''' <summary>
    ''' Incremented by every subscribed drawing event while the adapter is not disposed; starts at 0
    ''' and is only read by Capture.
    ''' </summary>
    Private generationValue As Long
    Public Event Changed As EventHandler Implements DrawingCore.ISupportDrawingSource.Changed
    Public Event UpdateStarted As EventHandler Implements DrawingCore.ISupportDrawingSource.UpdateStarted
    Public Event UpdateFinished As EventHandler Implements DrawingCore.ISupportDrawingSource.UpdateFinished

    ''' <summary>
    ''' Resolves the bridge plan layer from the view and fails unless a bridge model with a drawing
    ''' is active. The five handlers attached here stay in place until Dispose removes the same
    ''' delegates.
    ''' </summary>
    Friend Sub New(sourceView As Topomatic.Cad.View.CadView)
        If sourceView Is Nothing Then Throw New ArgumentNullException(NameOf(sourceView))
        Dim sourcePlan As BridgePlanCompoundLayer = BridgePlanContextResolver.Resolve(sourceView)
        If sourcePlan Is Nothing OrElse sourcePlan.Drawing Is Nothing Then
            Throw New InvalidOperationException("Активируйте модель мостов на плане.")
        End If

        planView = sourceView
        drawing = sourcePlan.Drawing
        ' Add, modify and before-remove all feed the single Changed event, so listeners cannot
        ' tell which kind of edit happened.
        AddHandler drawing.AfterAddEntity, AddressOf OnDrawingChanged
        AddHandler drawing.ModifyEntity, AddressOf OnDrawingChanged
        AddHandler drawing.BeforeRemoveEntity, AddressOf OnDrawingChanged
        AddHandler drawing.BeforeUpdate, AddressOf OnBeforeUpdate
        AddHandler drawing.AfterUpdate, AddressOf OnAfterUpdate
    End Sub

    ''' <summary>
    ''' Re-reads the whole drawing on every call, with no caching. Any malformed axis or record
    ''' anywhere in the drawing makes the call throw instead of returning a partial list.
    ''' </summary>
    Public Function GetSupports() As IReadOnlyList(Of DrawingCore.SupportDrawingSelection) Implements DrawingCore.ISupportDrawingSource.GetSupports
        ThrowIfDisposed()
        Return BuildSupportSelections(SnapshotEntities())
    End Function

    Public Function Capture(scope As DrawingCore.SupportScope, previousFrame As DrawingCore.SourceFrame) As DrawingCore.SourceCapture Implements DrawingCore.ISupportDrawingSource.Capture
        ThrowIfDisposed()
        If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))

        Dim rawEntities As Topomatic.Dwg.Entities.DwgEntity() = SnapshotEntities()
        ' The counter is read after the snapshot is taken, e.g. bridge id "A" and counter 5 give
        ' "A:5". Two captures with the same string had no subscribed drawing event between them.
        Dim generation As String = scope.BridgeId & ":" &
            generationValue.ToString(CultureInfo.InvariantCulture)
        Return CaptureEntities(scope, previousFrame, rawEntities, generation)
    End Function

    ''' <summary>
    ''' Строит атомарный снимок опоры из уже собранного набора примитивов чертежа.
    ''' </summary>
    Friend Shared Function CaptureEntities(
        scope As DrawingCore.SupportScope,
        previousFrame As DrawingCore.SourceFrame,
        entities As IEnumerable(Of Topomatic.Dwg.Entities.DwgEntity),
        snapshotGeneration As String) As DrawingCore.SourceCapture
        If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))
        ' Running the full selection rules first enforces the drawing-wide axis checks (line
        ' geometry, unique ids and numbers per bridge) before extraction. A scope that is absent
        ' from that list fails here with the not-found message.
        If Not BuildSupportSelections(entities).Any(
            Function(item) String.Equals(item.Scope.BridgeId, scope.BridgeId, StringComparison.Ordinal) AndAlso
                String.Equals(item.Scope.SupportAxisRawId, scope.SupportAxisRawId, StringComparison.Ordinal)) Then
            Throw New InvalidOperationException("Связанная ось опоры не найдена.")
        End If

        Dim taggedEntities As List(Of TaggedEntity) = ReadAllTaggedEntities(entities)
        Dim axisEntity As TaggedEntity = Nothing
        Dim supportNumber As Integer
        For Each item As TaggedEntity In taggedEntities
            ' An axis matches on trimmed bridge id, trimmed element id and the axisPillar role;
            ' records of other roles or bridges are ignored in this pass.
            If item.Data.Name = StructureElement.typeObject.axisPillar AndAlso
                    String.Equals(item.Data.IdStructure.Trim(), scope.BridgeId, StringComparison.Ordinal) AndAlso
                    String.Equals(item.Data.IdElement.Trim(), scope.SupportAxisRawId, StringComparison.Ordinal) Then
                ' A second matching axis record throws instead of letting the last one silently
                ' win.
                If axisEntity IsNot Nothing Then Throw InvalidRecord(item.Data, "Идентификатор оси опоры неоднозначен.")
                axisEntity = item
                ' For an axis record the number comes from Number, or from NumberPillar as a
                ' fallback. Model records below are matched by NumberPillar alone.
                supportNumber = ReadSupportNumber(item.Data, True)
            End If
        Next

        If axisEntity Is Nothing Then Throw New InvalidOperationException("Связанная ось опоры не найдена.")
        Dim axisLine As Topomatic.Dwg.Entities.DwgLine =
            TryCast(axisEntity.Entity, Topomatic.Dwg.Entities.DwgLine)
        If axisLine Is Nothing Then Throw InvalidRecord(axisEntity.Data, "Ось опоры не является отрезком.")

        Dim elements As New List(Of DrawingCore.SourceElementSnapshot)()
        Dim roleIds As New HashSet(Of String)(StringComparer.Ordinal)
        ' The axis midpoint is the reference point for every model's geometry, e.g. start (0,0,0)
        ' and end (10,4,2) give (5,2,1).
        Dim repositionPoint As New Vector3D(
            axisLine.StartPoint.X * 0.5 + axisLine.EndPoint.X * 0.5,
            axisLine.StartPoint.Y * 0.5 + axisLine.EndPoint.Y * 0.5,
            axisLine.StartPoint.Z * 0.5 + axisLine.EndPoint.Z * 0.5)
        For Each item As TaggedEntity In taggedEntities
            ' The OrElse chain short-circuits. Records from other bridges or with non-model roles
            ' are skipped before their number is read, so only same-bridge support-model records
            ' must carry a valid NumberPillar; otherwise the whole capture throws.
            If Not String.Equals(item.Data.IdStructure.Trim(), scope.BridgeId, StringComparison.Ordinal) OrElse
                    Not IsSupportModelRole(item.Data.Name) OrElse
                    ReadSupportNumber(item.Data, False) <> supportNumber Then Continue For
            ' Roles accepted by IsSupportModelRole but not by IsSupportedRole (walls, handrails,
            ' the icecutter and others) abort the capture rather than being left out, so a support
            ' is captured either with its whole model set or not at all.
            If Not IsSupportedRole(item.Data.Name) Then
                Throw InvalidRecord(
                    item.Data,
                    "Тип модели " & item.Data.Name.ToString() &
                    " пока не поддерживается связанным чертежом. Выберите промежуточную опору с поддерживаемым составом.")
            End If

            Dim modelElement As DwgModel3DElement = TryCast(item.Entity, DwgModel3DElement)
            If modelElement Is Nothing Then Throw InvalidRecord(item.Data, "Запись модели опоры не связана с 3D-элементом.")
            Dim modelId As String = RequiredIdentity(item.Data.IdElement, "модель опоры")
            ' Model element ids must be unique within one captured support; a repeat throws.
            If Not roleIds.Add(modelId) Then Throw InvalidRecord(item.Data, "Идентификатор модели опоры должен быть уникальным.")
            Dim roleLabel As String = item.Data.Name.ToString()
            Dim roleKey As String = BridgeSectionSourceIdentity.BuildCanonicalKey(item.Data)
            If roleKey.Length = 0 Then Throw InvalidRecord(item.Data, "Не удалось построить семантический ключ модели опоры.")
            ' The role suffix is lower-cased, e.g. canonical key "K" with role modelRack becomes
            ' "K|role=modelrack".
            roleKey &= "|role=" & roleLabel.ToLowerInvariant()
            Dim reference As New DrawingCore.SourceElementReference(
                scope, modelId, roleKey, roleLabel, DrawingCore.SourceRepresentation.Model)
            ' Triangles and topology are taken in world coordinates relative to the axis midpoint
            ' computed above.
            Dim worldGeometry As WorldModelGeometry =
                BridgeSectionBuilder.GetWorldGeometryStrict(modelElement, repositionPoint)
            ' Each element gets its own empty parameter dictionary; no numeric parameters are
            ' extracted here.
            elements.Add(New DrawingCore.SourceElementSnapshot(
                reference, worldGeometry.Triangles, EmptyParameters(), worldGeometry.Topology))
        Next
        If elements.Count = 0 Then Throw New InvalidOperationException(
            "Для выбранной опоры не найдены поддерживаемые 3D-модели.")

        ' The endpoints keep the stored order of the line, so a line drawn in the opposite
        ' direction swaps start and end in the capture.
        Dim start As New DrawingCore.ModelPoint3(
            axisLine.StartPoint.X, axisLine.StartPoint.Y, axisLine.StartPoint.Z)
        Dim [end] As New DrawingCore.ModelPoint3(
            axisLine.EndPoint.X, axisLine.EndPoint.Y, axisLine.EndPoint.Z)
        ' previousFrame is passed through unchanged and is not inspected by this method.
        Return New DrawingCore.SourceCapture(
            scope, snapshotGeneration, start, [end], elements, previousFrame)
    End Function

    ''' <summary>
    ''' Определяет типы моделей, распознаваемые связанным чертежом в первом поддерживаемом срезе.
    ''' </summary>
    Friend Shared Function IsSupportedRole(role As StructureElement.typeObject) As Boolean
        ' The eight roles listed here are the only ones Capture turns into snapshots.
        ' IsSupportModelRole also uses this set as the first half of its wider test.
        Select Case role
            Case StructureElement.typeObject.modelGrillage,
                 StructureElement.typeObject.modelPreparation,
                 StructureElement.typeObject.modelRack,
                 StructureElement.typeObject.modelNozzle,
                 StructureElement.typeObject.modelRigel,
                 StructureElement.typeObject.modelPile,
                 StructureElement.typeObject.modelSubFermenters,
                 StructureElement.typeObject.modelUSubFermenters
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Читает положительный порядковый номер промежуточной опоры.
    ''' </summary>
    Friend Shared Function ReadSupportNumber(data As StructureElement, axisRecord As Boolean) As Integer
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        ' KeyParameter must parse as JSON before any key is read; a non-JSON value throws even
        ' when the record is otherwise valid.
        If Not FuncJson.IsValidJson(data.KeyParameter) Then Throw InvalidRecord(
            data,
            "Параметры элемента не являются корректным JSON.")

        ' Axis records try Number first and then NumberPillar. If Number parses as 0, the value is
        ' rejected by the > 0 test and NumberPillar, say 3, is used instead.
        Dim keys As String() = If(axisRecord,
            New String() {"Number", "NumberPillar"},
            New String() {"NumberPillar"})
        For Each key As String In keys
            Dim number As Integer
            ' NumberStyles.Integer allows surrounding whitespace and a sign. "-2" parses but fails
            ' the > 0 test, and "3.0" does not parse at all.
            If Integer.TryParse(
                    FuncJson.getValue(data.KeyParameter, key),
                    NumberStyles.Integer,
                    CultureInfo.InvariantCulture,
                    number) AndAlso number > 0 Then
                Return number
            End If
        Next
        ' Reached only when no listed key yields a positive integer.
        Throw InvalidRecord(data, "В параметрах отсутствует корректный номер опоры.")
    End Function

    ''' <summary>
    ''' Проверяет, является ли примитив тематически размеченным объектом опоры.
    ''' </summary>
    Friend Shared Function HasProjectRecord(entity As Topomatic.Dwg.Entities.DwgEntity) As Boolean
        ' Tests only that one of the two table keys is present; it does not read or check the
        ' content the way ReadTaggedRecordStrict does.
        If entity Is Nothing OrElse Not entity.HasExtensionDictionary Then Return False
        Dim dictionary As Topomatic.Dwg.DwgDictionary = entity.GetExtensionDictionary()
        Return dictionary IsNot Nothing AndAlso
            (dictionary.ContainsKey(StructureElement.tableXRecords.PROJECT_STRUCTURES.ToString()) OrElse
             dictionary.ContainsKey(StructureElement.tableXRecords.PROJECT_BRIDGE.ToString()))
    End Function

    ' Читает строго оба поддерживаемых варианта XRecord без молчаливых пропусков ошибок.
    Friend Shared Function ReadTaggedRecordStrict(entity As Topomatic.Dwg.Entities.DwgEntity) As StructureElement
        If entity Is Nothing Then Throw New ArgumentNullException(NameOf(entity))
        ' Nothing means "not a project entity" and callers skip it. A table that is present but
        ' malformed throws instead.
        If Not entity.HasExtensionDictionary Then Return Nothing
        Dim dictionary As Topomatic.Dwg.DwgDictionary = entity.GetExtensionDictionary()
        If dictionary Is Nothing Then Return Nothing

        Dim typedTable As Topomatic.Dwg.DwgDictionary =
            FindDictionary(dictionary, StructureElement.tableXRecords.PROJECT_STRUCTURES.ToString())
        ' When both tables exist, PROJECT_STRUCTURES wins and PROJECT_BRIDGE is never read.
        If typedTable IsNot Nothing Then Return ReadFieldRecord(entity, typedTable, False)
        Dim legacyTable As Topomatic.Dwg.DwgDictionary =
            FindDictionary(dictionary, StructureElement.tableXRecords.PROJECT_BRIDGE.ToString())
        If legacyTable Is Nothing Then Return Nothing
        ' Корректный Field-layout читается как эталонный XRecord, а не как legacy.
        If FindDictionary(legacyTable, "Field") IsNot Nothing Then
            Return ReadFieldRecord(entity, legacyTable, False)
        End If
        ' Everything else under PROJECT_BRIDGE is read as the row-per-field legacy layout.
        Return ReadLegacyRecord(entity, legacyTable)
    End Function

    ' Строит пользовательский список только из полностью идентифицированных осей опор.
    Friend Shared Function BuildSupportSelections(entities As IEnumerable(Of Topomatic.Dwg.Entities.DwgEntity)) As IReadOnlyList(Of DrawingCore.SupportDrawingSelection)
        If entities Is Nothing Then Throw New ArgumentNullException(NameOf(entities))
        Dim taggedEntities As New List(Of TaggedEntity)()
        For Each entity As Topomatic.Dwg.Entities.DwgEntity In entities
            ' A null entry fails here with a clear message. Because CaptureEntities calls this
            ' method first, the same rule covers capture input too.
            If entity Is Nothing Then Throw New InvalidOperationException(
                "Список примитивов содержит пустой элемент.")
            Dim data As StructureElement = ReadTaggedRecordStrict(entity)
            If data IsNot Nothing Then taggedEntities.Add(New TaggedEntity(entity, data))
        Next

        ' Bridge names come from axisBridge records. If a bridge id repeats, the last non-blank
        ' name wins.
        Dim bridgeNames As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each item As TaggedEntity In taggedEntities
            If item.Data.Name <> StructureElement.typeObject.axisBridge Then Continue For
            Dim bridgeId As String = RequiredIdentity(item.Data.IdStructure, "сооружение")
            Dim bridge As Bridges = item.Data.getBridge()
            If bridge IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(bridge.NameBridge) Then
                bridgeNames(bridgeId) = bridge.NameBridge.Trim()
            End If
        Next

        Dim selections As New List(Of DrawingCore.SupportDrawingSelection)()
        Dim scopeIds As New HashSet(Of String)(StringComparer.Ordinal)
        Dim numbers As New HashSet(Of String)(StringComparer.Ordinal)
        For Each item As TaggedEntity In taggedEntities
            If item.Data.Name <> StructureElement.typeObject.axisPillar Then Continue For
            ' Every axisPillar record must sit on a line, and a single bad axis fails the whole
            ' list.
            If TypeOf item.Entity IsNot Topomatic.Dwg.Entities.DwgLine Then
                Throw InvalidRecord(item.Data, "Ось опоры не является отрезком.")
            End If
            Dim number As Integer = ReadSupportNumber(item.Data, True)
            Dim axisId As String = RequiredIdentity(item.Data.IdElement, "ось опоры")
            Dim bridgeId As String = RequiredIdentity(item.Data.IdStructure, "сооружение")
            ' The NUL separator keeps composite keys apart, so "AB"+"C" and "A"+"BC" do not
            ' collide.
            If Not scopeIds.Add(bridgeId & ControlChars.NullChar & axisId) Then
                Throw InvalidRecord(item.Data, "Найдены две оси опоры с одинаковым идентификатором.")
            End If
            ' Support numbers must be unique within a bridge, but the same number may appear in
            ' different bridges.
            If Not numbers.Add(bridgeId & ControlChars.NullChar & number.ToString(CultureInfo.InvariantCulture)) Then
                Throw InvalidRecord(
                    item.Data,
                    "Найдены две оси опоры с номером " & number.ToString(CultureInfo.CurrentCulture) & ".")
            End If
            Dim bridgeCaption As String = Nothing
            ' Without a named axisBridge record the caption falls back to a shortened bridge id.
            If Not bridgeNames.TryGetValue(bridgeId, bridgeCaption) Then bridgeCaption = ShortIdentity(bridgeId)
            selections.Add(New DrawingCore.SupportDrawingSelection(
                New DrawingCore.SupportScope(bridgeId, axisId),
                "Опора №" & number.ToString(CultureInfo.CurrentCulture) & " — " & bridgeCaption))
        Next

        ' Sorting is by bridge id, then by caption text in the current culture. Captions compare
        ' as strings, so in a plain digit comparison support 10 sorts before support 2.
        selections.Sort(Function(left, right)
                            Dim bridgeCompare As Integer = StringComparer.CurrentCulture.Compare(
                                left.Scope.BridgeId, right.Scope.BridgeId)
                            If bridgeCompare <> 0 Then Return bridgeCompare
                            Return StringComparer.CurrentCulture.Compare(left.Caption, right.Caption)
                        End Function)
        ' Callers get a read-only wrapper over the sorted list.
        Return New ReadOnlyCollection(Of DrawingCore.SupportDrawingSelection)(selections)
    End Function

    ''' <summary>
    ''' Flattens the entities of every block. Distinct drops an entity reached through more than one
    ''' block, and ToArray fixes the set so later drawing edits do not change an ongoing read.
    ''' </summary>
    Private Function SnapshotEntities() As Topomatic.Dwg.Entities.DwgEntity()
        Dim blocks As Topomatic.Dwg.DwgBlocks = drawing.Blocks
        Return blocks.SelectMany(Function(block As Topomatic.Dwg.DwgBlock) block.Entities).Distinct().ToArray()
    End Function

    ' Читает строгие записи из уже снятого множества примитивов.
    Private Shared Function ReadAllTaggedEntities(
        entities As IEnumerable(Of Topomatic.Dwg.Entities.DwgEntity)) As List(Of TaggedEntity)
        ' Same strict read as the first loop of BuildSupportSelections, without its null-entry
        ' message.
        Dim result As New List(Of TaggedEntity)()
        For Each entity As Topomatic.Dwg.Entities.DwgEntity In entities
            Dim data As StructureElement = ReadTaggedRecordStrict(entity)
            If data IsNot Nothing Then result.Add(New TaggedEntity(entity, data))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The Field sub-dictionary is mandatory. Name, ClassObject, IdStructure and IdElement must be
    ''' non-blank, while Label, Description, KeyParameters and Note may be absent and then become
    ''' empty strings.
    ''' </summary>
    Private Shared Function ReadFieldRecord(
        entity As Topomatic.Dwg.Entities.DwgEntity,
        table As Topomatic.Dwg.DwgDictionary,
        legacyLayout As Boolean) As StructureElement
        Dim fieldTable As Topomatic.Dwg.DwgDictionary = FindDictionary(table, "Field")
        If fieldTable Is Nothing Then Throw New InvalidOperationException("XRecord не содержит обязательный словарь Field.")

        Dim data As New StructureElement()
        data.Label = FieldValue(fieldTable, "Label", False)
        data.Name = ParseEnumValue(Of StructureElement.typeObject)(FieldValue(fieldTable, "Name", True), "Name")
        data.ClassObject = ParseEnumValue(Of StructureElement.classStructure)(
            FieldValue(fieldTable, "ClassObject", True), "ClassObject")
        Dim classBridge As String = FieldValue(fieldTable, "ClassBridgeObject", False)
        ' ClassBridgeObject is parsed only when non-blank; otherwise the property keeps whatever
        ' value a new StructureElement has.
        If Not String.IsNullOrWhiteSpace(classBridge) Then _
            data.ClassBridgeObject = ParseEnumValue(Of StructureElement.classBridge)(
                classBridge, "ClassBridgeObject")
        data.Description = FieldValue(fieldTable, "Description", False)
        ' The stored key is the plural KeyParameters, while the property is KeyParameter.
        data.KeyParameter = FieldValue(fieldTable, "KeyParameters", False)
        data.IdStructure = FieldValue(fieldTable, "IdStructure", True)
        data.IdElement = FieldValue(fieldTable, "IdElement", True)
        data.Note = FieldValue(fieldTable, "Note", False)
        ' Validation runs before IdObject and DWGEntity are set, so a rejected record is never
        ' linked to its entity.
        ValidateStrictRecord(data, False)
        data.IdObject = CStr(entity.ObjectID)
        data.DWGEntity = entity
        Return data
    End Function

    Private Shared Function ReadLegacyRecord(
        entity As Topomatic.Dwg.Entities.DwgEntity,
        table As Topomatic.Dwg.DwgDictionary) As StructureElement
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Each child dictionary is one row holding Name and Value. Children of any other type are
        ' skipped, and row names repeated in any letter case throw.
        For Each item As KeyValuePair(Of String, Object) In table
            Dim record As Topomatic.Dwg.DwgDictionary = TryCast(item.Value, Topomatic.Dwg.DwgDictionary)
            If record Is Nothing Then Continue For
            Dim name As String = FieldValue(record, "Name", True)
            Dim value As String = FieldValue(record, "Value", False)
            If values.ContainsKey(name) Then Throw New InvalidOperationException(
                "Legacy PROJECT_BRIDGE содержит повторяющееся поле " & name & ".")
            values.Add(name, value)
        Next
        ' A table with no rows at all is an error, not an untagged entity.
        If values.Count = 0 Then Throw New InvalidOperationException(
            "Legacy PROJECT_BRIDGE не содержит строк данных.")

        Dim data As New StructureElement()
        data.Label = LegacyValue(values, "Label", False)
        ' In this layout the Name row holds the description text, while the Description row is the
        ' preferred source for the role; when it is blank, the Name row is used instead.
        data.Description = LegacyValue(values, "Name", False)
        Dim roleSource As String = LegacyValue(values, "Description", False)
        If String.IsNullOrWhiteSpace(roleSource) Then roleSource = data.Description
        data.Name = ResolveLegacyRole(roleSource)
        ' Legacy rows carry no class, so the class is inferred from the resolved role.
        data.ClassObject = InferLegacyClass(data.Name)
        data.KeyParameter = LegacyValue(values, "KeyParameters", False)
        ' Ids are taken from the first alias with a non-blank value, e.g. IdStructure before
        ' BrigeID; if every alias is blank or missing, the record throws.
        data.IdStructure = FirstLegacyValue(values, New String() {"IdStructure", "BrigeID"})
        data.IdElement = FirstLegacyValue(values, New String() {"IdElement", "ElementID"})
        data.Note = LegacyValue(values, "Note", False)
        ' With legacyLayout True the class check is skipped, because InferLegacyClass always
        ' returns a defined value.
        ValidateStrictRecord(data, True)
        data.IdObject = CStr(entity.ObjectID)
        data.DWGEntity = entity
        Return data
    End Function

    Private Shared Sub ValidateStrictRecord(data As StructureElement, legacyLayout As Boolean)
        If data Is Nothing Then Throw New InvalidOperationException(
            "XRecord не содержит данных элемента.")
        ' IsDefined rejects numeric values outside the enum, and the Null role is rejected
        ' explicitly.
        If Not [Enum].IsDefined(GetType(StructureElement.typeObject), data.Name) OrElse
                data.Name = StructureElement.typeObject.Null Then Throw InvalidRecord(
            data, "Не задана однозначная роль элемента.")
        If Not legacyLayout AndAlso
                Not [Enum].IsDefined(GetType(StructureElement.classStructure), data.ClassObject) Then _
                Throw InvalidRecord(data, "Не задан поддерживаемый класс элемента.")
        ' Both ids are trimmed in place, so everything downstream compares trimmed values.
        data.IdStructure = RequiredIdentity(data.IdStructure, "сооружение")
        data.IdElement = RequiredIdentity(data.IdElement, "элемент")
    End Sub

    Private Shared Function FindDictionary(
        parent As Topomatic.Dwg.DwgDictionary,
        key As String) As Topomatic.Dwg.DwgDictionary
        If parent Is Nothing Then Return Nothing
        ' Keys match ignoring case and the first match wins. A matching key whose value is not a
        ' dictionary throws rather than counting as absent.
        For Each item As KeyValuePair(Of String, Object) In parent
            If String.Equals(item.Key, key, StringComparison.OrdinalIgnoreCase) Then
                Dim typed As Topomatic.Dwg.DwgDictionary = TryCast(item.Value, Topomatic.Dwg.DwgDictionary)
                If typed Is Nothing Then Throw New InvalidOperationException(
                    "XRecord " & key & " имеет неверный тип.")
                Return typed
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function FieldValue(
        dictionary As Topomatic.Dwg.DwgDictionary,
        key As String,
        required As Boolean) As String
        For Each item As KeyValuePair(Of String, Object) In dictionary
            If String.Equals(item.Key, key, StringComparison.OrdinalIgnoreCase) Then
                ' A non-string value throws even for optional fields. A whitespace-only optional
                ' value is returned as it is, not as an empty string.
                Dim value As String = TryCast(item.Value, String)
                If value Is Nothing Then Throw New InvalidOperationException(
                    "Поле " & key & " имеет неверный тип.")
                If required AndAlso String.IsNullOrWhiteSpace(value) Then Throw New InvalidOperationException(
                    "Поле " & key & " не заполнено.")
                Return value
            End If
        Next
        If required Then Throw New InvalidOperationException("Поле " & key & " отсутствует.")
        Return String.Empty
    End Function

    Private Shared Function LegacyValue(
        values As IDictionary(Of String, String),
        key As String,
        required As Boolean) As String
        Dim value As String = Nothing
        ' Key lookup ignores case because ReadLegacyRecord builds the map with OrdinalIgnoreCase,
        ' and a stored Nothing is returned as an empty string.
        If values.TryGetValue(key, value) Then
            If required AndAlso String.IsNullOrWhiteSpace(value) Then Throw New InvalidOperationException(
                "Поле " & key & " не заполнено.")
            Return If(value, String.Empty)
        End If
        If required Then Throw New InvalidOperationException("Поле " & key & " отсутствует.")
        Return String.Empty
    End Function

    Private Shared Function FirstLegacyValue(
        values As IDictionary(Of String, String),
        keys As IEnumerable(Of String)) As String
        For Each key As String In keys
            Dim value As String = LegacyValue(values, key, False)
            If Not String.IsNullOrWhiteSpace(value) Then Return value
        Next
        Throw New InvalidOperationException("Legacy PROJECT_BRIDGE не содержит обязательный идентификатор.")
    End Function

    Private Shared Function ParseEnumValue(Of T As Structure)(value As String, fieldName As String) As T
        Dim parsed As T
        Try
            ' Enum.Parse also accepts numeric text such as "999" and comma-joined names; IsDefined
            ' then rejects any result that is not a single declared member.
            Dim objectValue As Object = [Enum].Parse(GetType(T), value, True)
            If Not [Enum].IsDefined(GetType(T), objectValue) Then
                Throw New ArgumentException()
            End If
            parsed = CType(objectValue, T)
        Catch ex As Exception
            Throw New InvalidOperationException("Поле " & fieldName & " содержит неизвестное значение.")
        End Try
        Return parsed
    End Function

    Private Shared Function ResolveLegacyRole(value As String) As StructureElement.typeObject
        If String.IsNullOrWhiteSpace(value) Then Throw New InvalidOperationException(
            "Legacy PROJECT_BRIDGE не задаёт роль элемента.")
        Dim source As String = value.Trim()
        ' This fixed phrase is matched before the general search and maps straight to axisBridge.
        If String.Equals(source, "Главная ось сооружения", StringComparison.OrdinalIgnoreCase) Then
            Return StructureElement.typeObject.axisBridge
        End If
        ' A role matches by enum name or by its description, ignoring case, and the first match in
        ' GetValues order wins. A match on Null leaves the loop and ends in the unknown-role
        ' error.
        For Each role As StructureElement.typeObject In [Enum].GetValues(GetType(StructureElement.typeObject))
            If String.Equals(role.ToString(), source, StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(StructureElement.GetDescription(role), source, StringComparison.OrdinalIgnoreCase) Then
                If role = StructureElement.typeObject.Null Then Exit For
                Return role
            End If
        Next
        Throw New InvalidOperationException(
            "Legacy PROJECT_BRIDGE содержит неизвестную роль элемента: " & source & ".")
    End Function

    ''' <summary>
    ''' Both fermenter roles share one class. Any role not listed, including roles outside the
    ''' supported set, becomes OtherObject.
    ''' </summary>
    Private Shared Function InferLegacyClass(role As StructureElement.typeObject) As StructureElement.classStructure
        Select Case role
            Case StructureElement.typeObject.axisBridge : Return StructureElement.classStructure.Bridges
            Case StructureElement.typeObject.axisPillar : Return StructureElement.classStructure.MiddlePillar
            Case StructureElement.typeObject.modelGrillage : Return StructureElement.classStructure.GrillagePillar
            Case StructureElement.typeObject.modelPreparation : Return StructureElement.classStructure.PreparationPillar
            Case StructureElement.typeObject.modelRack : Return StructureElement.classStructure.RackPillar
            Case StructureElement.typeObject.modelNozzle : Return StructureElement.classStructure.NozzlePillar
            Case StructureElement.typeObject.modelRigel : Return StructureElement.classStructure.RigelPillar
            Case StructureElement.typeObject.modelPile : Return StructureElement.classStructure.PilePillar
            Case StructureElement.typeObject.modelSubFermenters, StructureElement.typeObject.modelUSubFermenters : Return StructureElement.classStructure.SubFermenters
            Case Else : Return StructureElement.classStructure.OtherObject
        End Select
    End Function

    Private Shared Function ShortIdentity(value As String) As String
        Dim source As String = RequiredIdentity(value, "сооружение")
        ' Ids of up to 12 characters are kept whole; a 36-character id shows only its first 8
        ' characters followed by an ellipsis.
        If source.Length <= 12 Then Return source
        Return source.Substring(0, 8) & "…"
    End Function

    ''' <summary>
    ''' Returns true for the supported roles plus ten further support roles. Capture uses this wider
    ''' set to find support members, then rejects those outside the supported set.
    ''' </summary>
    Private Shared Function IsSupportModelRole(role As StructureElement.typeObject) As Boolean
        If IsSupportedRole(role) Then Return True
        Select Case role
            Case StructureElement.typeObject.modelCabinetWall,
                 StructureElement.typeObject.modelCabinetWallPlate,
                 StructureElement.typeObject.modelLeftHand,
                 StructureElement.typeObject.modelLeftHandCornice,
                 StructureElement.typeObject.modelRightHand,
                 StructureElement.typeObject.modelRightHandCornice,
                 StructureElement.typeObject.modelLeftPostcard,
                 StructureElement.typeObject.modelRightPostcard,
                 StructureElement.typeObject.modelIcecutter,
                 StructureElement.typeObject.modelSiteMonolitPillar
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function ConvertTriangles(
        values As IEnumerable(Of Double())) As IEnumerable(Of DrawingCore.ModelTriangle)
        Dim result As New List(Of DrawingCore.ModelTriangle)()
        For Each triangle As Double() In values
            ' Each array holds x, y, z of three vertices in order, so exactly 9 values are
            ' required; null or any other length throws.
            If triangle Is Nothing OrElse triangle.Length <> 9 Then Throw New InvalidOperationException(
                "Извлечена неполная треугольная грань.")
            result.Add(New DrawingCore.ModelTriangle(
                New DrawingCore.ModelPoint3(triangle(0), triangle(1), triangle(2)),
                New DrawingCore.ModelPoint3(triangle(3), triangle(4), triangle(5)),
                New DrawingCore.ModelPoint3(triangle(6), triangle(7), triangle(8))))
        Next
        Return result
    End Function

    Private Shared Function EmptyParameters() As IDictionary(Of String, Double)
        ' A fresh dictionary on each call means elements never share one mutable instance.
        Return New Dictionary(Of String, Double)(StringComparer.Ordinal)
    End Function

    ''' <summary>
    ''' Blank or whitespace-only values throw with the given description; any other value comes back
    ''' trimmed.
    ''' </summary>
    Private Shared Function RequiredIdentity(value As String, description As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Throw New InvalidOperationException("Не задан идентификатор: " & description & ".")
        End If
        Return value.Trim()
    End Function

    ''' <summary>
    ''' Builds the exception without throwing it, so callers write Throw InvalidRecord(...). The
    ''' role is appended in brackets, e.g. "... [axisPillar]", and left out only when data is
    ''' Nothing.
    ''' </summary>
    Private Shared Function InvalidRecord(
        data As StructureElement,
        message As String) As InvalidOperationException
        Dim roleName As String = If(data Is Nothing, String.Empty, data.Name.ToString())
        Return New InvalidOperationException(
            message & If(roleName.Length = 0,
                         String.Empty,
                         " [" & roleName & "]"))
    End Function

    ''' <summary>
    ''' After Dispose, late events are ignored. The counter is raised before the event, so a
    ''' listener that captures at once already gets the new generation.
    ''' </summary>
    Private Sub OnDrawingChanged(sender As Object, e As EventArgs)
        If disposedValue Then Return
        generationValue += 1
        RaiseEvent Changed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Update start and end also move the generation, so a capture taken during an update differs
    ''' from captures taken before and after it.
    ''' </summary>
    Private Sub OnBeforeUpdate(sender As Object, e As EventArgs)
        If disposedValue Then Return
        generationValue += 1
        RaiseEvent UpdateStarted(Me, EventArgs.Empty)
    End Sub

    Private Sub OnAfterUpdate(sender As Object, e As EventArgs)
        If disposedValue Then Return
        generationValue += 1
        RaiseEvent UpdateFinished(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Safe to call twice: the flag is set first, and the handler guards use it for any event that
    ''' is already in flight.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then Return
        disposedValue = True
        RemoveHandler drawing.AfterAddEntity, AddressOf OnDrawingChanged
        RemoveHandler drawing.ModifyEntity, AddressOf OnDrawingChanged
        RemoveHandler drawing.BeforeRemoveEntity, AddressOf OnDrawingChanged
        RemoveHandler drawing.BeforeUpdate, AddressOf OnBeforeUpdate
        RemoveHandler drawing.AfterUpdate, AddressOf OnAfterUpdate
    End Sub

    Private Sub ThrowIfDisposed()
        If disposedValue Then Throw New ObjectDisposedException("SupportDrawingSourceAdapter")
    End Sub

    ''' <summary>
    ''' Pairs an entity with the record read from it, so later passes need not read the extension
    ''' dictionary again.
    ''' </summary>
    Private NotInheritable Class TaggedEntity
        Friend ReadOnly Property Entity As Topomatic.Dwg.Entities.DwgEntity
        Friend ReadOnly Property Data As StructureElement

        Friend Sub New(entity As Topomatic.Dwg.Entities.DwgEntity, data As StructureElement)
            Me.Entity = entity
            Me.Data = data
        End Sub
    End Class
End Class
