' Builds front-projection source captures of a bridge support from its pillar components. Each
' component is turned into triangulated world-space elements with matching metadata. BuildMiddle
' and BuildLast create one CaptureBuilder for a scope, owner and frame, add the main beam and then
' the optional parts in a fixed order, and call Build. AppendPiles later merges pile elements into
' a snapshot that is already ready. Each part becomes either a shell lofted between a top and a
' bottom contour held in a ContourPair, or a prepared 3D model, and every part goes through
' AddModel. Exceptions raised during a build are returned as a failed snapshot instead of being
' thrown.
Imports System.Globalization
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime

Friend NotInheritable Class SupportFrontCaptureBuilder
    ''' <summary>
    ''' The private constructor stops instances from being created, since every entry point is
    ''' Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the source unchanged when it is Nothing, not ready, or has no piles, so callers may
    ''' pass any snapshot. Otherwise it returns a new snapshot whose elements are the source
    ''' elements followed by the pile elements.
    ''' </summary>
    Friend Shared Function AppendPiles(source As SupportFrontSourceSnapshot,
                                       piles As PilePillar(),
                                       document As Topomatic.Visualization.Constructions.ConstructionDocument,
                                       layout As PileLayoutDefinition) As SupportFrontSourceSnapshot
        If source Is Nothing OrElse Not source.IsReady OrElse piles Is Nothing OrElse piles.Length = 0 Then Return source
        Try

            ' A fresh builder starts its sequence at zero, so pile identities repeat sequence
            ' numbers already used in the source. They differ only through the
            ' "pile-<column>-<row>" role suffix.
            Dim pileBuilder = New CaptureBuilder(source.Capture.Scope, source.Owner, source.Capture.Frame)
            pileBuilder.AddPiles(piles, document, layout)
            Dim pileCapture = pileBuilder.Build()
            ' ToDictionary creates a new dictionary, so the metadata of the source snapshot is
            ' never changed by the merge.
            Dim metadata = source.Metadata.ToDictionary(Function(item) item.Key,
                                                        Function(item) item.Value)
            ' Dictionary.Add throws if a pile identity matches an existing key. The Catch below
            ' turns that into a failed snapshot rather than silently overwriting the entry.
            For Each item In pileCapture.Metadata
                metadata.Add(item.Key, item.Value)
            Next
            ' The merged capture is renamed "support-section-piles" but keeps the scope and frame
            ' of the source.
            Return SupportFrontSourceSnapshot.Success(
                source.Owner,
                New DrawingCore.SourceCapture(
                    source.Capture.Scope,
                    "support-section-piles",
                    source.Capture.Frame,
                    source.Capture.Elements.Concat(pileCapture.Capture.Elements)),
                metadata)
        Catch ex As System.Exception
            ' The failure keeps the owner, and the exception text is prefixed so pile errors can
            ' be told apart from errors in the main build.
            Return SupportFrontSourceSnapshot.Failed(source.Owner, "Сечение свай: " & ex.Message)
        End Try
    End Function

    Friend Shared Function CreateFrame(axis As DwgLine) As DrawingCore.SourceFrame
        Return SupportFrontProjectionFrame.Create(axis)
    End Function

    ''' <summary>
    ''' Only the rigel is required. Nothing for bearings or racks is skipped inside the Add methods,
    ''' and grillage and preparation are checked here. The order of the Add calls sets the sequence
    ''' numbers that appear in element identities.
    ''' </summary>
    Friend Shared Function BuildMiddle(scope As DrawingCore.SupportScope,
                                       owner As Integer,
                                       frame As DrawingCore.SourceFrame,
                                       rigel As RigelPillar,
                                       bearings As SubFermenters(),
                                       racks As RackPillar(),
                                       grillage As GrillagePillar,
                                       preparation As PreparationPillar) As SupportFrontSourceSnapshot
        If rigel Is Nothing Then Return SupportFrontSourceSnapshot.[Failed](owner, "Не рассчитана геометрия ригеля.")
        Try

            Dim builder = New CaptureBuilder(scope, owner, frame)
            ' Axis throws when the point collection is Nothing, and the Catch below reports that
            ' as a failure. The temporary line is disposed once the solid has been built from it.
            ' The rigel origin is the start of its axis.
            Using rigelAxis = Axis(rigel._elementBridgePoint)
                builder.AddPointBody("rigel", StructureElement.typeObject.modelRigel, SupportPreviewElementKind.MainBeam,
                                      rigel._elementBridgePoint.ListPointModel, rigel._elementBridgePoint.StartAxisPoint, rigelAxis)
            End Using
            builder.AddBearings(bearings)
            builder.AddRacks(racks)
            If grillage IsNot Nothing Then builder.AddGrillage(grillage)
            If preparation IsNot Nothing Then builder.AddPreparation(preparation)
            ' Build throws if no element was added; the Catch turns that into a failed snapshot.
            Return builder.[Build]()
        Catch ex As System.Exception
            Return SupportFrontSourceSnapshot.[Failed](owner, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only the nozzle is required here. The wing parts, the cabinet wall, the grillage and the
    ''' preparation are each added only when present. The left/right flag picks both the role text
    ''' and the object type.
    ''' </summary>
    Friend Shared Function BuildLast(scope As DrawingCore.SupportScope,
                                     owner As Integer,
                                     frame As DrawingCore.SourceFrame,
                                     nozzle As NozzlePillar,
                                     bearings As SubFermenters(),
                                     cabinetWall As CabinetWallPillar,
                                     leftHand As HandPillar,
                                     rightHand As HandPillar,
                                     leftPostcard As PostcardPillar,
                                     rightPostcard As PostcardPillar,
                                     racks As RackPillar(),
                                     grillage As GrillagePillar,
                                     preparation As PreparationPillar) As SupportFrontSourceSnapshot
        If nozzle Is Nothing Then Return SupportFrontSourceSnapshot.[Failed](owner, "Не рассчитана геометрия насадки.")
        Try

            Dim builder = New CaptureBuilder(scope, owner, frame)
            ' Unlike the rigel, the nozzle origin is the midpoint of its axis. For example, a
            ' start of (0,0,0) and an end of (10,0,2) give (5,0,1).
            Using nozzleAxis = Axis(nozzle._elementBridgePoint)
                builder.AddPointBody("nozzle", StructureElement.typeObject.modelNozzle, SupportPreviewElementKind.MainBeam,
                                      nozzle._elementBridgePoint.ListPointModel,
                                      Middle(nozzle._elementBridgePoint.StartAxisPoint,
                                             nozzle._elementBridgePoint.EndAxisPoint), nozzleAxis)
            End Using
            builder.AddBearings(bearings)
            If cabinetWall IsNot Nothing Then builder.AddCabinetWall(cabinetWall)
            If leftHand IsNot Nothing Then builder.AddHand(leftHand, True)
            If rightHand IsNot Nothing Then builder.AddHand(rightHand, False)
            If leftPostcard IsNot Nothing Then builder.AddPostcard(leftPostcard, True)
            If rightPostcard IsNot Nothing Then builder.AddPostcard(rightPostcard, False)
            builder.AddRacks(racks)
            If grillage IsNot Nothing Then builder.AddGrillage(grillage)
            If preparation IsNot Nothing Then builder.AddPreparation(preparation)
            Return builder.[Build]()
        Catch ex As System.Exception
            Return SupportFrontSourceSnapshot.[Failed](owner, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The caller owns the returned line and must dispose it. Every call site wraps it in Using.
    ''' </summary>
    Private Shared Function Axis(points As PointsCollections) As DwgLine
        If points Is Nothing Then Throw New InvalidOperationException("Не задана ось элемента опоры.")
        Return New DwgLine() With {.StartPoint = points.StartAxisPoint, .EndPoint = points.EndAxisPoint}
    End Function

    ''' <summary>
    ''' Component-wise average: (2,4,6) and (4,8,10) give (3,6,8).
    ''' </summary>
    Private Shared Function Middle(first As Vector3D, second As Vector3D) As Vector3D
        Return New Vector3D((first.X + second.X) * 0.5R, (first.Y + second.Y) * 0.5R, (first.Z + second.Z) * 0.5R)
    End Function

    ''' <summary>
    ''' Collects the elements and metadata for one capture. An instance is meant for a single Build,
    ''' and its sequence counter keeps growing across all Add calls.
    ''' </summary>
    Private NotInheritable Class CaptureBuilder
        Private ReadOnly scope As DrawingCore.SupportScope
        Private ReadOnly owner As Integer
        Private ReadOnly frame As DrawingCore.SourceFrame
        ''' <summary>
        ''' Elements are kept in the order they were added. That order is the order of the capture's
        ''' elements.
        ''' </summary>
        Private ReadOnly elements As New List(Of DrawingCore.SourceElementSnapshot)()
        ''' <summary>
        ''' Keyed by element identity with ordinal comparison. Each key has the same text as the
        ''' identity of its element reference.
        ''' </summary>
        Private ReadOnly metadata As New Dictionary(Of String, SupportFrontElementMetadata)(StringComparer.Ordinal)
        ''' <summary>
        ''' Counter of elements added so far. AddModel increments it before use, so the first
        ''' element gets 1.
        ''' </summary>
        Private sequence As Integer

        Friend Sub New(scope As DrawingCore.SupportScope,
                       owner As Integer,
                       frame As DrawingCore.SourceFrame)
            If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))
            ' The owner must be positive because it is embedded in every identity and in the
            ' capture name.
            If owner <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(owner))
            If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
            Me.scope = scope
            Me.owner = owner
            Me.frame = frame
        End Sub

        Friend Function Build() As SupportFrontSourceSnapshot
            ' A capture with no elements is treated as an error, not as an empty result.
            If elements.Count = 0 Then Throw New InvalidOperationException("Не построена геометрия опоры для фронтальной проекции.")
            Return SupportFrontSourceSnapshot.Success(
                owner,
                New DrawingCore.SourceCapture(
                    scope,
                    "support-front-" & owner.ToString(CultureInfo.InvariantCulture),
                    frame,
                    elements),
                metadata)
        End Function

        ''' <summary>
        ''' Lofts a solid between the top and bottom contours built from the points. The optional
        ''' guide line is passed to the solid creator and may be Nothing. The contours are disposed
        ''' once the shell exists.
        ''' </summary>
        Friend Sub AddPointBody(role As String,
                                objectType As StructureElement.typeObject,
                                kind As SupportPreviewElementKind,
                                points As IDictionary(Of Integer, PointStructure),
                                origin As Vector3D,
                                Optional guide As DwgLine = Nothing)
            Using contours = StandardContours(points)
                AddShell(role, objectType, kind, New CreateDwgObject(Nothing).createSolid3DByTwoPolylines3d(contours.Top, contours.Bottom, guide), origin)
            End Using
        End Sub

        ''' <summary>
        ''' A Nothing array adds nothing, but a Nothing entry throws. With row 2 and span 3 the role
        ''' is "bearing-2-3". Duplicate row/span pairs still get distinct identities through the
        ''' sequence number.
        ''' </summary>
        Friend Sub AddBearings(values As SubFermenters())
            If values Is Nothing Then Return
            For Each bearing In values
                If bearing Is Nothing Then Throw New InvalidOperationException("Список подферменников содержит пустой элемент.")
                Dim elementRole = "bearing-" & bearing.NumberRow.ToString(CultureInfo.InvariantCulture) & "-" & bearing.NumberProlet.ToString(CultureInfo.InvariantCulture)
                Using contours = StandardContours(bearing._elementBridgePoint.ListPointModel)
                    AddShell(elementRole,
                             StructureElement.typeObject.modelSubFermenters,
                             SupportPreviewElementKind.Bearing,
                             SubFermenterModel.CreateBearingShell(contours.Top, contours.Bottom),
                             bearing._elementBridgePoint.CenterTopPoint)
                End Using
                ' A non-empty second point set adds a widening part. Its contours are always built
                ' and checked for at least three points, even when ClippedWideningMesh replaces
                ' them as the shell source. The widening origin is the first top vertex.
                If bearing._elementBridgePoint.ListPointSecondModel IsNot Nothing AndAlso bearing._elementBridgePoint.ListPointSecondModel.Count > 0 Then
                    Using secondContours = StandardContours(bearing._elementBridgePoint.ListPointSecondModel)
                        Dim [widening] As Brep.Shell = If(bearing.ClippedWideningMesh Is Nothing,
                            SubFermenterModel.CreateBearingShell(secondContours.Top, secondContours.Bottom),
                            SubFermenterModel.CreateBearingShell(bearing.ClippedWideningMesh))
                        AddShell(elementRole & "-widening", StructureElement.typeObject.modelUSubFermenters,
                                 SupportPreviewElementKind.Bearing, [widening], secondContours.Top(0))
                    End Using
                End If
            Next
        End Sub

        ''' <summary>
        ''' Expects a non-null array with non-null entries. AppendPiles only guarantees that the
        ''' array is non-empty. The column and row are formatted with the current culture.
        ''' </summary>
        Friend Sub AddPiles(values As PilePillar(),
                            document As Topomatic.Visualization.Constructions.ConstructionDocument,
                            layout As PileLayoutDefinition)
            For Each pile In values
                Using model = PileModel.CreatePreviewModel(pile, document, layout)
                    AddModel("pile-" & pile.NumberColumn.ToString() & "-" & pile.NumberRow.ToString(),
                             StructureElement.typeObject.modelPile, SupportPreviewElementKind.Pile, model)
                End Using
            Next
        End Sub

        ''' <summary>
        ''' A rack takes one of three paths: Custom with geometry uses a prepared model, Square uses
        ''' a lofted point body, and every other type uses a generated cylinder. A Custom rack
        ''' without CustomGeometry therefore falls through to the cylinder path.
        ''' </summary>
        Friend Sub AddRacks(values As RackPillar())
            If values Is Nothing Then Return
            For Each rack In values
                If rack Is Nothing Then Throw New InvalidOperationException("Список стоек содержит пустой элемент.")
                Dim elementRole = "rack-" & rack.Number.ToString(CultureInfo.InvariantCulture)
                If rack.RackType = RackPillar.TypeRack.Custom AndAlso rack.CustomGeometry IsNot Nothing Then
                    Using model = New DwgModel3DElement()
                        ' Rotation is converted from radians to degrees before it is applied. For
                        ' example, π/2 becomes 90.
                        RackModel.ApplyCustomRackGeometry(model, rack.CustomGeometry,
                                                          rack._elementBridgePoint.CenterBottomPoint,
                                                          rack._elementBridgePoint.CenterTopPoint,
                                                          rack.Rotation * 180.0R / Math.PI)
                        AddModel(elementRole, StructureElement.typeObject.modelRack, SupportPreviewElementKind.Rack, model)
                    End Using
                ElseIf rack.RackType = RackPillar.TypeRack.Square Then
                    AddPointBody(elementRole, StructureElement.typeObject.modelRack, SupportPreviewElementKind.Rack,
                                 rack._elementBridgePoint.ListPointModel, rack._elementBridgePoint.StartAxisPoint)
                Else
                    ' Octagonal racks get 8 segments. Circle racks, Custom racks without geometry
                    ' and any other type get 20.
                    Dim segments As Integer = If(rack.RackType = RackPillar.TypeRack.Octagonal, 8, 20)
                    ' Radius is half the diameter and height is Height plus TopSeal. For example,
                    ' diameter 1.2, height 6 and TopSeal 0.3 give radius 0.6 and height 6.3.
                    Dim shellValue As Brep.Shell = Brep.Tools.Cylinder(rack.Diameter / 2.0R, rack.Diameter / 2.0R, rack.Height + rack.TopSeal, segments)
                    ' This repeats the vertex check from AddShell because this path builds its
                    ' model directly.
                    If shellValue Is Nothing OrElse shellValue.Vertices.Count < 4 Then
                        Throw New InvalidOperationException("Не удалось построить 3D-геометрию элемента: " & elementRole)
                    End If
                    Dim element = New StaticSolidElement(elementRole, "SmdxElement", New ImProperties(), shellValue, New ImDocuments())
                    Using model = New DwgModel3DElement()
                        ' The cylinder is placed at the bottom centre of the rack. Unlike
                        ' AddShell, no Origin is set on the element.
                        model.Position = rack._elementBridgePoint.CenterBottomPoint
                        model.Element = element
                        Dim parameters As IDictionary(Of String, Double) = Nothing
                        ' Only Circle racks carry typed parameters: centre, radius and height
                        ' under "support.section.circle.*" keys. Octagonal and other racks get an
                        ' empty dictionary in AddModel.
                        If rack.RackType = RackPillar.TypeRack.Circle Then
                            Dim c = rack._elementBridgePoint.CenterBottomPoint
                            parameters = New Dictionary(Of String, Double)(StringComparer.Ordinal) From {
                                {"support.section.circle.v1", 1.0R},
                                {"support.section.circle.cx", c.X},
                                {"support.section.circle.cy", c.Y},
                                {"support.section.circle.cz", c.Z},
                                {"support.section.circle.radius", rack.Diameter / 2.0R},
                                {"support.section.circle.height", rack.Height + rack.TopSeal}
                            }
                        End If
                        AddModel(elementRole, StructureElement.typeObject.modelRack, SupportPreviewElementKind.Rack, model, parameters)
                    End Using
                End If
            Next
        End Sub

        Friend Sub AddGrillage(value As GrillagePillar)
            ' A guide axis is used only when HeightDrain is positive. Using with Nothing skips
            ' Dispose, so the non-drained case needs no extra branch.
            Using guide = If(value.HeightDrain > 0, Axis(value._elementBridgePoint), Nothing)
                AddPointBody("grillage", StructureElement.typeObject.modelGrillage, SupportPreviewElementKind.Grillage,
                             value._elementBridgePoint.ListPointModel, value._elementBridgePoint.CenterTopPoint, guide)
            End Using
        End Sub

        ''' <summary>
        ''' The preparation origin is the start of its axis. It takes no guide.
        ''' </summary>
        Friend Sub AddPreparation(value As PreparationPillar)
            AddPointBody("preparation", StructureElement.typeObject.modelPreparation, SupportPreviewElementKind.Preparation,
                         value._elementBridgePoint.ListPointModel, value._elementBridgePoint.StartAxisPoint)
        End Sub

        ''' <summary>
        ''' Adds the wall body. When a second point set is present, it also adds a plate lofted
        ''' along the line between the points coded "middlePt1" and "middlePt2".
        ''' </summary>
        Friend Sub AddCabinetWall(value As CabinetWallPillar)
            AddPointBody("cabinet-wall", StructureElement.typeObject.modelCabinetWall, SupportPreviewElementKind.Wall,
                         value._elementBridgePoint.ListPointModel, value._elementBridgePoint.CenterTopPoint)
            If value._elementBridgePoint.ListPointSecondModel IsNot Nothing AndAlso value._elementBridgePoint.ListPointSecondModel.Count > 0 Then
                ' The plate axis and the contours are both disposed after the plate shell is
                ' created. The plate origin is the first top vertex.
                Using plateAxis = New DwgLine With {.StartPoint = value.getPointByCodeSecond("middlePt1"), .EndPoint = value.getPointByCodeSecond("middlePt2")}
                    Using contours = StandardContours(value._elementBridgePoint.ListPointSecondModel)
                        AddShell("cabinet-wall-plate", StructureElement.typeObject.modelCabinetWallPlate, SupportPreviewElementKind.Wall,
                                 New CreateDwgObject(Nothing).createSolid3DByTwoPolylines3d(contours.Top, contours.Bottom, plateAxis),
                                 contours.Top(0))
                    End Using
                End Using
            End If
        End Sub

        ''' <summary>
        ''' The main wing body uses HandContours, which may add stepped bottom vertices, and is
        ''' lofted with no guide. Its origin is the midpoint of its axis.
        ''' </summary>
        Friend Sub AddHand(value As HandPillar, leftSide As Boolean)
            Using contours = HandContours(value._elementBridgePoint.ListPointModel)
                AddShell(If(leftSide, "left-hand", "right-hand"),
                         If(leftSide, StructureElement.typeObject.modelLeftHand, StructureElement.typeObject.modelRightHand),
                         SupportPreviewElementKind.Wing,
                         New CreateDwgObject(Nothing).createSolid3DByTwoPolylines3d(contours.Top, contours.Bottom, Nothing),
                         Middle(value._elementBridgePoint.StartAxisPoint, value._elementBridgePoint.EndAxisPoint))
            End Using
            ' An optional cornice comes from the second point set and uses plain contours. Its
            ' origin is the first top vertex.
            If value._elementBridgePoint.ListPointSecondModel IsNot Nothing AndAlso value._elementBridgePoint.ListPointSecondModel.Count > 0 Then
                Using secondContours = StandardContours(value._elementBridgePoint.ListPointSecondModel)
                    AddShell(If(leftSide, "left-hand-cornice", "right-hand-cornice"),
                             If(leftSide, StructureElement.typeObject.modelLeftHandCornice, StructureElement.typeObject.modelRightHandCornice),
                             SupportPreviewElementKind.Wing,
                             New CreateDwgObject(Nothing).createSolid3DByTwoPolylines3d(secondContours.Top, secondContours.Bottom, Nothing),
                             secondContours.Top(0))
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Postcards are plain point bodies placed at the midpoint of their axis. The side flag
        ''' picks the role and the object type.
        ''' </summary>
        Friend Sub AddPostcard(value As PostcardPillar, leftSide As Boolean)
            AddPointBody(If(leftSide, "left-postcard", "right-postcard"),
                         If(leftSide, StructureElement.typeObject.modelLeftPostcard, StructureElement.typeObject.modelRightPostcard),
                         SupportPreviewElementKind.Wing,
                         value._elementBridgePoint.ListPointModel,
                         Middle(value._elementBridgePoint.StartAxisPoint, value._elementBridgePoint.EndAxisPoint))
        End Sub

        Private Sub AddShell(role As String,
                             objectType As StructureElement.typeObject,
                             kind As SupportPreviewElementKind,
                             shellValue As Brep.Shell,
                             origin As Vector3D)
            ' A shell with fewer than four vertices cannot be a closed solid, so it is rejected
            ' together with a Nothing shell.
            If shellValue Is Nothing OrElse shellValue.Vertices.Count < 4 Then
                Throw New InvalidOperationException("Не удалось построить 3D-геометрию элемента: " & role)
            End If
            ' The element origin and the model position are both set to the same point, so the
            ' world geometry is produced relative to that origin.
            Dim element = New StaticSolidElement(role, "SmdxElement", New ImProperties(), shellValue, New ImDocuments()) With {.Origin = origin}
            ' The model is disposed after AddModel. AddModel keeps only the extracted triangles
            ' and topology, not the model itself.
            Using model = New DwgModel3DElement()
                model.Position = origin
                model.Element = element
                AddModel(role, objectType, kind, model)
            End Using
        End Sub

        Private Sub AddModel(role As String,
                             objectType As StructureElement.typeObject,
                             kind As SupportPreviewElementKind,
                             model As DwgModel3DElement,
                             Optional typedParameters As IDictionary(Of String, Double) = Nothing)
            ' World geometry is read from the model at its current Position. This must happen
            ' before the caller disposes the model.
            Dim geometry = BridgeSectionBuilder.GetWorldGeometryStrict(model, model.Position, True, True)
            sequence += 1
            ' With owner 7, the third added element and role "rack-2", the identity is
            ' "support-front/7/3/rack-2". The sequence keeps it unique within one builder.
            Dim identity = String.Join("/", {"support-front", owner.ToString(CultureInfo.InvariantCulture), sequence.ToString(CultureInfo.InvariantCulture), role})
            Dim reference = New DrawingCore.SourceElementReference(
                scope,
                identity,
                identity,
                objectType.ToString(),
                DrawingCore.SourceRepresentation.Model)

            elements.Add(New DrawingCore.SourceElementSnapshot(
                reference,
                geometry.Triangles,
                If(typedParameters, New Dictionary(Of String, Double)(StringComparer.Ordinal)),
                geometry.Topology))
            ' Metadata and element share the same identity, so a snapshot consumer can look up the
            ' role and kind of each element.
            metadata.Add(identity, New SupportFrontElementMetadata(identity, owner, role, kind))
        End Sub

        ''' <summary>
        ''' The top contour is the points as given. Each bottom vertex is offset by (-dx, -dy, +dz).
        ''' For example, (10,5,100) with dx 0.5, dy 0 and dz -2 gives (9.5,5,98). Fewer than three
        ''' points throws.
        ''' </summary>
        Private Shared Function StandardContours(points As IDictionary(Of Integer, PointStructure)) _
            As ContourPair
            If points Is Nothing OrElse points.Count < 3 Then Throw New InvalidOperationException("Недостаточно точек для построения модели опоры.")
            Dim top As DwgPolyline3D = Nothing
            Dim bottom As DwgPolyline3D = Nothing
            Try

                top = New DwgPolyline3D() With {.Closed = True}
                bottom = New DwgPolyline3D() With {.Closed = True}
                For Each point In points.Values
                    top.Add(New Vector3D(point.X, point.Y, point.Z))
                    bottom.Add(New Vector3D(point.X - point.dx, point.Y - point.dy, point.Z + point.dz))
                Next
                Return New ContourPair(top, bottom)
            Catch
                If top IsNot Nothing Then top.Dispose()
                If bottom IsNot Nothing Then bottom.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' At least four points are required. Where dz2 is non-zero, two bottom vertices are added,
        ''' so the bottom contour can have more vertices than the top.
        ''' </summary>
        Private Shared Function HandContours(points As IDictionary(Of Integer, PointStructure)) _
            As ContourPair
            If points Is Nothing OrElse points.Count < 4 Then
                Throw New InvalidOperationException("Недостаточно точек откосного крыла.")
            End If

            Dim top As DwgPolyline3D = Nothing
            Dim bottom As DwgPolyline3D = Nothing
            Try

                top = New DwgPolyline3D() With {.Closed = True}
                bottom = New DwgPolyline3D() With {.Closed = True}
                For Each point In points.Values
                    top.Add(New Vector3D(point.X, point.Y, point.Z))
                    Dim lowerPoint = New Vector3D(point.X - point.dx,
                                                  point.Y - point.dy,
                                                  point.Z + point.dz)
                    If point.dz2 <> 0.0R Then
                        Dim upperPoint = New Vector3D(point.X - point.dx,
                                                      point.Y - point.dy,
                                                      point.Z + point.dz2)
                        ' The pair order follows the point code. "leftPt" adds lower then upper,
                        ' "rightPt" adds upper then lower, and any other code adds only the lower
                        ' vertex. For example, "leftPt1" at Z 50 with dz -3 and dz2 -1 adds Z 47
                        ' and then Z 49.
                        If point.Code IsNot Nothing AndAlso point.Code.IndexOf("leftPt", StringComparison.Ordinal) >= 0 Then
                            bottom.Add(lowerPoint)
                            bottom.Add(upperPoint)
                        ElseIf point.Code IsNot Nothing AndAlso point.Code.IndexOf("rightPt", StringComparison.Ordinal) >= 0 Then
                            bottom.Add(upperPoint)
                            bottom.Add(lowerPoint)
                        Else
                            bottom.Add(lowerPoint)
                        End If
                    Else
                        bottom.Add(lowerPoint)
                    End If
                Next
                Return New ContourPair(top, bottom)
            Catch
                If top IsNot Nothing Then top.Dispose()
                If bottom IsNot Nothing Then bottom.Dispose()
                Throw
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Owns both contour polylines. Dispose can be called more than once and releases each polyline
    ''' only on the first call.
    ''' </summary>
    Private NotInheritable Class ContourPair
        Implements IDisposable

        Private disposedValue As Boolean

        Friend Sub New(top As DwgPolyline3D, bottom As DwgPolyline3D)
            _Top = top
            _Bottom = bottom
        End Sub

        Friend ReadOnly Property Top As DwgPolyline3D
        Friend ReadOnly Property Bottom As DwgPolyline3D

        Public Sub Dispose() Implements IDisposable.Dispose
            If disposedValue Then Return
            disposedValue = True
            If Top IsNot Nothing Then Top.Dispose()
            If Bottom IsNot Nothing Then Bottom.Dispose()
        End Sub
    End Class
End Class
