' Locates, creates and draws the top and bottom 3D polyline contours of a bridge pillar grillage,
' and carries the pillar and element numbers that identify each contour. drawContour turns the
' grillage's model points into a top ring and an offset bottom ring. It looks up each ring through
' getContour in the per-type dictionary of structure elements, and falls back to createContour
' when none matches. A new contour has its polyline built from scratch, its KeyParameter set to
' the JSON of its numbers and its XRecords written, while an existing one is only redrawn with the
' new points. Both polylines end up in the drawing's active space, styled, and are returned keyed
' by contour type.
Imports System.ComponentModel
Imports DalvaTec.StructureElement
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

Public Class GrillageContour
    ''' <summary>
    ''' Pillar number and element number within the pillar; together they identify one contour, and
    ''' both stay 0 when the parameterless constructor is used.
    ''' </summary>
    Private _numberPillar As Integer = 0
    Private _numberSubPillar As Integer = 0

    Public Sub New()
    End Sub

    Public Sub New(NumberPillar As Integer, NumberSubPillar As Integer)
        _numberPillar = NumberPillar
        _numberSubPillar = NumberSubPillar
    End Sub

    ''' <summary>
    ''' The ReadOnly attribute only locks the value in a property grid; code can still assign it
    ''' through the setter.
    ''' </summary>
    <Browsable(True)>
    <ComponentModel.Description("Номер опоры")>
    <Category("Свойства")>
    <DisplayName("Номер опоры")>
    <[ReadOnly](True)>
    Public Property NumberPillar() As Integer
        Get
            Return _numberPillar
        End Get
        Set(value As Integer)
            _numberPillar = value
        End Set
    End Property

    <Browsable(True)>
    <ComponentModel.Description("Номер элемента")>
    <Category("Свойства")>
    <DisplayName("Номер элемента")>
    <[ReadOnly](True)>
    Public Property NumberSubPillar() As Integer
        Get
            Return _numberSubPillar
        End Get
        Set(value As Integer)
            _numberSubPillar = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh pillar-grillage element with a new GUID id, empty KeyParameter and Note, and
    ''' an empty polyline; drawContour relies on that zero-vertex polyline to tell a new contour
    ''' from one already drawn. The description is set only for the two grillage contour types; any
    ''' other type leaves it unset.
    ''' </summary>
    Public Shared Function createContour(idBridge As String, type As typeObject) As StructureElement

        Dim contour As New StructureElement
        contour.Label = "Мосты и путепроводы"
        contour.ClassBridgeObject = StructureElement.classBridge.Pillars
        contour.ClassObject = StructureElement.classStructure.GrillagePillar
        contour.Name = type

        If type = StructureElement.typeObject.counterGrillageBottom Then
            contour.Description = "Контур ростверка по низу"
        ElseIf type = StructureElement.typeObject.counterGrillageTop Then
            contour.Description = "Контур ростверка по верху"
        End If

        contour.KeyParameter = ""
        contour.IdElement = System.Guid.NewGuid().ToString
        contour.IdStructure = idBridge
        contour.Note = ""
        contour.DWGEntity = New DwgPolyline3D

        Return contour

    End Function

    ''' <summary>
    ''' Returns the first element of the given type whose grillage data has the requested pillar and
    ''' element numbers. It returns Nothing when the dictionary is missing, the pillar number is
    ''' below 1, the type has no list, or no element matches. Null list entries and entries without
    ''' grillage data are skipped.
    ''' </summary>
    Public Shared Function getContour(ByRef dictionaryObjectsBridge As Dictionary(Of typeObject, List(Of StructureElement)), numberPillar As Integer, typeContour As typeObject, Optional numberSubPillar As Integer = 0) As StructureElement

        Dim contourOut As StructureElement = Nothing

        If IsNothing(dictionaryObjectsBridge) Then
            Return Nothing
        Else
            If numberPillar < 1 Then Return Nothing

            If dictionaryObjectsBridge.ContainsKey(typeContour) Then
                Dim ListContour = dictionaryObjectsBridge.Item(typeContour)
                If Not IsNothing(ListContour) Then
                    If ListContour.Count > 0 Then
                        For i As Integer = 0 To ListContour.Count - 1
                            Dim contour = ListContour(i)
                            If Not IsNothing(contour) Then
                                Dim objData As GrillageContour = contour.getGrillageCounterPillar
                                If Not IsNothing(objData) Then
                                    If numberPillar = objData.NumberPillar Then
                                        ' An element number of 0 means any: it is replaced by the
                                        ' first pillar match's own number, so the next check
                                        ' passes and that element is returned. For pillar 2 with
                                        ' elements 1 and 3 in that order, asking for element 0
                                        ' yields element 1.
                                        If numberSubPillar = 0 Then numberSubPillar = objData.NumberSubPillar

                                        If numberSubPillar = objData.NumberSubPillar Then
                                            contourOut = contour
                                            Exit For
                                        End If
                                    End If
                                End If

                            End If
                        Next
                    End If
                End If
            End If

        End If

        Return contourOut

    End Function

    Public Shared Function drawContour(ByRef activProjectDocument As Topomatic.Dwg.Drawing, userGrillage As GrillagePillar, idBridge As String, ByRef dictionaryObjectsBridge As Dictionary(Of typeObject, List(Of StructureElement)), templateXML As String) As Dictionary(Of typeObject, DwgPolyline3D)

        Dim dictionaryOutput As New Dictionary(Of StructureElement.typeObject, DwgPolyline3D)

        ' Without a grillage or either axis end point nothing is drawn and an empty dictionary is
        ' returned.
        If IsNothing(userGrillage) Then Return dictionaryOutput
        If IsNothing(userGrillage._elementBridgePoint.StartAxisPoint) Then Return dictionaryOutput
        If IsNothing(userGrillage._elementBridgePoint.EndAxisPoint) Then Return dictionaryOutput

        'если границ нет, то выходим
        Dim nameCollection As String = "Искусственные сооружения" ' название коллекции (слоя)
        Dim stylesXML As New ProjectCivilStructuresStyle(activProjectDocument)


        '-----------------------------------------------------------------------------------------------------------
        ' ---В начало
        '-----------------------------------------------------------------------------------------------------------

        stylesXML.setObjectStyle(templateXML, nameCollection, "Опоры мостовых сооружений", ProjectCivilStructuresStyle.typeEntity.Полилиния, "Ростверк (верх контура)")

        Dim CollectionPointsTop As New List(Of Vector3D)
        Dim CollectionPointsBottom As New List(Of Vector3D)


        ' Points are collected only when the model has more than three; otherwise both lists stay
        ' empty and are passed on as they are.
        If userGrillage._elementBridgePoint.ListPointModel.Count > 3 Then

            For i As Integer = 0 To userGrillage._elementBridgePoint.ListPointModel.Count - 1
                Dim data = userGrillage._elementBridgePoint.ListPointModel.ElementAt(i)
                Dim point As PointStructure = data.Value
                Dim NewPoint As New Vector3D(point.X, point.Y, point.Z)
                ' Each bottom vertex is the top vertex shifted by the point's offsets, subtracting
                ' dx and dy but adding dz: top (10, 4, 5) with dx 2, dy 1, dz -1.5 gives bottom
                ' (8, 3, 3.5).
                Dim dx0 = point.X - point.dx
                Dim dy0 = point.Y - point.dy
                Dim dz0 = point.Z + point.dz

                Dim NewPointBottom As New Vector3D(dx0, dy0, dz0)
                CollectionPointsTop.Add(NewPoint)
                CollectionPointsBottom.Add(NewPointBottom)

            Next

        End If

        ' The grillage's Number is passed as the element number, so a grillage numbered 0 matches
        ' the first top contour of its pillar.
        Dim contourTop As StructureElement = getContour(dictionaryObjectsBridge, userGrillage.NumberPillar, StructureElement.typeObject.counterGrillageTop, userGrillage.Number)
        Dim entContourTop As New DwgPolyline3D

        If IsNothing(contourTop) Then
            contourTop = createContour(idBridge, StructureElement.typeObject.counterGrillageTop)
            entContourTop = contourTop.DWGEntity
        Else
            entContourTop = contourTop.DWGEntity
        End If

        Dim createDwg As New CreateDwgObject(activProjectDocument)

        ' A polyline with no vertices marks a contour that has just been created, so it is built
        ' from the points and tagged with its key and XRecords; an existing one keeps its entity
        ' and only has its vertices replaced.
        If entContourTop.Count = 0 Then

            entContourTop = createDwg.createPolyline3D(CollectionPointsTop, True)

            ' The key stores the pillar and element numbers as JSON.
            Dim keyParam As String = JsonConvert.SerializeObject(New DalvaTec.GrillageContour(userGrillage.NumberPillar, userGrillage.Number))
            contourTop.KeyParameter = keyParam

            FuncXRecords.setXRecords(entContourTop, StructureElement.tableXRecords.PROJECT_STRUCTURES, contourTop, "")
        Else

            createDwg.reDrawPolyline3D(entContourTop, CollectionPointsTop)
        End If

        ' Added only when absent, so repeated redraws do not put the same polyline in the space
        ' twice.
        If Not activProjectDocument.ActiveSpace.Entities.Contains(entContourTop) Then
            ' перерисовываем объект на чертеже
            activProjectDocument.ActiveSpace.Entities.Add(entContourTop)
        End If

        stylesXML.setObjectStyle(entContourTop)
        ' Each contour type is added once, so this Add and the bottom one cannot collide.
        dictionaryOutput.Add(StructureElement.typeObject.counterGrillageTop, entContourTop)


        ' bottom
        '-----------------------------------------------------------------------------------------------------------
        ' ---В начало

        stylesXML.setObjectStyle(templateXML, nameCollection, "Опоры мостовых сооружений", ProjectCivilStructuresStyle.typeEntity.Полилиния, "Ростверк (низ контура)")

        ' Mirrors the top section with the bottom type, the bottom style and the offset point
        ' list.
        Dim contourBottom As StructureElement = getContour(dictionaryObjectsBridge, userGrillage.NumberPillar, StructureElement.typeObject.counterGrillageBottom, userGrillage.Number)
        Dim entContourBottom As New DwgPolyline3D

        If IsNothing(contourBottom) Then
            contourBottom = createContour(idBridge, StructureElement.typeObject.counterGrillageBottom)
            entContourBottom = contourBottom.DWGEntity
        Else
            entContourBottom = contourBottom.DWGEntity
        End If

        If entContourBottom.Count = 0 Then

            entContourBottom = createDwg.createPolyline3D(CollectionPointsBottom, True)

            Dim keyParam As String = JsonConvert.SerializeObject(New DalvaTec.NozzleContour(userGrillage.NumberPillar, userGrillage.Number))
            contourBottom.KeyParameter = keyParam

            FuncXRecords.setXRecords(entContourBottom, StructureElement.tableXRecords.PROJECT_STRUCTURES, contourBottom, "")
        Else

            createDwg.reDrawPolyline3D(entContourBottom, CollectionPointsBottom)
        End If

        If Not activProjectDocument.ActiveSpace.Entities.Contains(entContourBottom) Then
            ' перерисовываем объект на чертеже
            activProjectDocument.ActiveSpace.Entities.Add(entContourBottom)
        End If

        stylesXML.setObjectStyle(entContourBottom)
        dictionaryOutput.Add(StructureElement.typeObject.counterGrillageBottom, entContourBottom)
        ' Whenever the early checks pass, the result holds both contour types.
        Return dictionaryOutput
    End Function

End Class
