' Builds parameter sets for the two end cones of a bridge, one at each terminal support, runs the
' cone calculation, and reduces its world-space results to a stable hash. CreateDefault and
' CreateStandardDraft both walk the Start end and then the Finish end, resolving the terminal
' support number and its local frame before deriving per-cone settings, so the start cone always
' comes first in Cones. Calculate prepares the caller's parameters against the current bridge
' objects before computing geometry. CalculateFingerprint serializes every geometry through a
' family of Append helpers into one text, converting each local point to world coordinates through
' the cone's frame, and then hashes that text. Two results give the same hash only when every
' appended value, and the order it was written in, match.
Imports System.Text
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Globalization
Imports Topomatic.Cad.Foundation

Partial Public NotInheritable Class BridgeConeDesignBuilder
  Private Const OmittedCoreVolumeThreshold As Double = 0.000000000001R
  Private Shared ReadOnly EarthBodyColor As System.Drawing.Color = System.Drawing.Color.FromArgb(166, 124, 82)
  ''' <summary>
  ''' The seven structure element types that make up a cone design: the plan, then the earthwork,
  ''' protection, toe, riprap, stair body and stair railing models.
  ''' </summary>
  Friend Shared ReadOnly ConeDesignTypes() As StructureElement.typeObject = {
    StructureElement.typeObject.bridgeConeDesignPlan,
    StructureElement.typeObject.bridgeConeDesignEarthworkModel,
    StructureElement.typeObject.bridgeConeDesignProtectionModel,
    StructureElement.typeObject.bridgeConeDesignToeModel,
    StructureElement.typeObject.bridgeConeDesignRiprapModel,
    StructureElement.typeObject.bridgeConeDesignStairBodyModel,
    StructureElement.typeObject.bridgeConeDesignStairRailingModel
  }

  ''' <summary>
  ''' The private constructor keeps the class from being instantiated, and every member shown is
  ''' Shared.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Builds a default for both ends whose crest follows the support contour. The crest boundary
  ''' takes its near corners from the nasadka attachment's top corners and its far corners from the
  ''' support wing top boundary. Widths are clamped to at least 1, and elevations are offsets from
  ''' the frame's reference elevation. For example, reference 100.0 with LeftWidth 0.6 gives crest
  ''' 99.8, ground 95.0 and LeftCrestWidth 1.0. ValidateParameters runs only after both cones are
  ''' added, so its checks cover the complete set.
  ''' </summary>
  Public Shared Function CreateDefault(root As MirobexBridgesModel, bridgeAxis As StructureElement, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As BridgeConeDesignParameters
    If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
    Dim parameters As New BridgeConeDesignParameters With {
      .TerrainSurfaceReference = If(bridge.EarthSurfaceName, String.Empty)
    }
    Dim endPositions() As BridgeConeDesignEndPosition = {BridgeConeDesignEndPosition.Start, BridgeConeDesignEndPosition.Finish}
    For Each endPosition In endPositions
      Dim supportNumber As Integer = ResolveTerminalSupportNumber(objects, bridge, endPosition)
      Dim frame As BridgeConeWorldFrame = ResolveFrame(objects, supportNumber, endPosition)
      Dim nasadkaAttachment As BridgeConeNasadkaAttachment = ResolveNasadkaAttachment(objects, supportNumber, frame)
      Dim wingTopBoundary As BridgeConeDesignCrestBoundary = ResolveSupportWingTopBoundary(objects, supportNumber, frame)
      Dim crestBoundary As New BridgeConeDesignCrestBoundary(nasadkaAttachment.TopLeft, wingTopBoundary.FarLeft, wingTopBoundary.FarRight, nasadkaAttachment.TopRight)
      ' Ground follows the terrain surface only when the bridge names one. A null or blank
      ' EarthSurfaceName becomes an empty reference, which selects ExplicitElevation at
      ' GroundElevation instead.
      Dim cone As New BridgeConeEndDesignParameters With {
        .EndPosition = endPosition,
        .SupportNumber = supportNumber,
        .CrestMode = BridgeConeDesignCrestMode.SupportContour,
        .CrestElevationMode = BridgeConeDesignCrestElevationMode.SupportWingTop,
        .Name = If(endPosition = BridgeConeDesignEndPosition.Start, "Первый крайний конус", "Последний крайний конус"),
        .LeftCrestWidth = Math.Max(1.0R, frame.LeftWidth),
        .RightCrestWidth = Math.Max(1.0R, frame.RightWidth),
        .CrestElevation = frame.ReferenceElevation - 0.2R,
        .GroundElevation = frame.ReferenceElevation - 5.0R,
        .GroundMode = CType(If(String.IsNullOrWhiteSpace(parameters.TerrainSurfaceReference), BridgeConeDesignGroundMode.ExplicitElevation, BridgeConeDesignGroundMode.TerrainSurface), BridgeConeDesignGroundMode)
      }
      ' The nasadka connection is built from the cone as initialized above and from the combined
      ' crest boundary. It is created before ApplyBoundaryDimensions is applied to the same cone.
      cone.NasadkaConnection = CreateDefaultNasadkaConnection(cone, crestBoundary)
      ApplyBoundaryDimensions(cone, crestBoundary)
      parameters.Cones.Add(cone)
    Next
    BridgeConeDesignGeometry.ValidateParameters(parameters)
    Return parameters
  End Function

  ''' <summary>
  ''' Builds a standard draft for each end. Unlike CreateDefault, it needs the nasadka of the
  ''' terminal support and hands the cone to BridgeConeStandardDefaults.Create, whose returned
  ''' object replaces the draft. The resulting set is not passed through ValidateParameters here.
  ''' </summary>
  Public Shared Function CreateStandardDraft(bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As BridgeConeDesignParameters
    If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
    Dim parameters As New BridgeConeDesignParameters With {
      .TerrainSurfaceReference = If(bridge.EarthSurfaceName, String.Empty)
    }
    ' Clearing Cones ensures that only the two drafts built below are present, whatever the
    ' constructor may have put there.
    parameters.Cones.Clear()
    Dim endPositions() As BridgeConeDesignEndPosition = {BridgeConeDesignEndPosition.Start, BridgeConeDesignEndPosition.Finish}
    For Each endPosition In endPositions
      Dim supportNumber As Integer = ResolveTerminalSupportNumber(objects, bridge, endPosition)
      Dim frame As BridgeConeWorldFrame = ResolveFrame(objects, supportNumber, endPosition)
      ' RequireUniqueSupportElement selects the nozzle pillar axis of this support, using a label
      ' that names the support. The null-conditional call yields Nothing when no element comes
      ' back, and the next line turns that into an InvalidOperationException naming the support
      ' number.
      Dim nasadka As NozzlePillar = RequireUniqueSupportElement(NozzlePillar.getAxis(objects, supportNumber, 0), "насадка крайней опоры №" & supportNumber.ToString())?.getNozzlePillar()
      If nasadka Is Nothing Then Throw New InvalidOperationException("Для начальной привязки типового конуса нужна насадка крайней опоры №" & supportNumber.ToString() & ".")
      ' The draft starts with constant ground elevation, no toe, no support subtraction and every
      ' optional design reference set to Nothing. The Clear calls below empty the lists the
      ' constructor may have filled, so the standard defaults start from a blank cone.
      Dim draft As New BridgeConeEndDesignParameters With {
        .EndPosition = endPosition,
        .SupportNumber = supportNumber,
        .Name = If(endPosition = BridgeConeDesignEndPosition.Start, "Первый крайний конус", "Последний крайний конус"),
        .GroundMode = BridgeConeDesignGroundMode.ConstantElevation,
        .ToeMode = BridgeConeDesignToeMode.None,
        .ToeBottomWidth = Nothing,
        .SupportSubtractionMode = BridgeConeSupportSubtractionMode.NoSubtraction,
        .StandardDesign = Nothing,
        .StandardReference = Nothing,
        .NasadkaConnection = Nothing,
        .CrestPath = Nothing
      }
      draft.ToeSideTreatments.Clear()
      draft.ProtectionLayers.Clear()
      draft.TierOverrides.Clear()
      draft.Stairs.Clear()
      ' Four nasadka points, fetched by code and converted into the cone's local frame, anchor the
      ' standard geometry. The terrain surface reference is forwarded along with them.
      draft = BridgeConeStandardDefaults.Create(
          draft,
          frame.ToLocal(nasadka.getPointByCode("middlePt1", True)),
          frame.ToLocal(nasadka.getPointByCode("middlePt2", True)),
          frame.ToLocal(nasadka.getPointByCode("rightPt1", True)),
          frame.ToLocal(nasadka.getPointByCode("rightPt2", True)),
          parameters.TerrainSurfaceReference)
      parameters.Cones.Add(draft)
    Next
    Return parameters
  End Function

  ''' <summary>
  ''' Checks the model and its Arrangement, then refreshes the caller's parameters against the
  ''' current bridge objects. Geometry is then computed with the bridge id resolved from those same
  ''' objects.
  ''' </summary>
  Friend Shared Function Calculate(root As MirobexBridgesModel, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), parameters As BridgeConeDesignParameters) As List(Of BridgeConeWorldGeometry)
    If root Is Nothing OrElse root.Arrangement Is Nothing Then Throw New ArgumentNullException(NameOf(root))
    If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
    Dim preparedParameters As BridgeConeDesignParameters =
        PrepareCurrentParameters(bridge, objects, parameters)
    Return CalculateCurrent(root, objects, preparedParameters, ResolveBridgeId(objects))
  End Function

  ''' <summary>
  ''' For each geometry, appends the frame, the serialized parameters, the terrain resolution, the
  ''' road settings and every line, grid and facet in world coordinates. Then come the optional road
  ''' transition, toe sides, protection layers, stairs and support subtraction, and finally the
  ''' summary area and volumes. Crest, Daylight, breaklines, grids, facet lists, toe sides, stairs
  ''' and subtracted parts are enumerated directly, so they must be non-null.
  ''' </summary>
  Friend Shared Function CalculateFingerprint(geometries As IEnumerable(Of BridgeConeWorldGeometry)) As String
    If geometries Is Nothing Then Throw New ArgumentNullException(NameOf(geometries))
    Dim builder As New StringBuilder()
    For Each geometry As BridgeConeWorldGeometry In geometries
      AppendPoint(builder, geometry.Frame.Origin)
      AppendNumber(builder, geometry.Frame.OutwardX)
      AppendNumber(builder, geometry.Frame.OutwardY)
      AppendNumber(builder, geometry.Frame.RightX)
      AppendNumber(builder, geometry.Frame.RightY)
      AppendNumber(builder, geometry.Frame.LeftWidth)
      AppendNumber(builder, geometry.Frame.RightWidth)
      ' Parameters are included as compact JSON, so a parameter change alters the hash even when
      ' the geometry stays the same.
      builder.Append(JsonConvert.SerializeObject(geometry.Local.Parameters, Formatting.None)).Append("|")
      AppendTerrainResolution(builder, geometry.Local.TerrainResolution)
      ' A null road reference is written as an empty string, so a null reference and an empty one
      ' hash the same.
      builder.Append("road-reference:").Append(If(geometry.Local.Parameters.RoadElevationModelReference, String.Empty)).Append("|")
      AppendNumber(builder, geometry.Local.Parameters.RoadProfileVerticalOffset)
      AppendNumber(builder, geometry.Local.Parameters.NegativeOffsetGradientPermille)
      AppendNumber(builder, geometry.Local.Parameters.PositiveOffsetGradientPermille)
      AppendWorldBoundary(builder, geometry, geometry.Local.EffectiveCrestBoundary)
      AppendWorldLine(builder, geometry, geometry.Local.Crest)
      ' FinishedCrest is written only when it is present and non-empty. A missing crest and an
      ' empty one both contribute nothing.
      If geometry.Local.FinishedCrest IsNot Nothing AndAlso geometry.Local.FinishedCrest.Count > 0 Then
        AppendWorldLine(builder, geometry, geometry.Local.FinishedCrest)
      End If
      ' Fragments take precedence: when any exist, the single FinishedShelfOuter line is not
      ' hashed at all, even if it is also set.
      If geometry.Local.FinishedShelfOuterFragments IsNot Nothing AndAlso
         geometry.Local.FinishedShelfOuterFragments.Count > 0 Then
        AppendWorldLines(builder, geometry, geometry.Local.FinishedShelfOuterFragments)
      ElseIf geometry.Local.FinishedShelfOuter IsNot Nothing AndAlso
          geometry.Local.FinishedShelfOuter.Count > 0 Then
        AppendWorldLine(builder, geometry, geometry.Local.FinishedShelfOuter)
      End If
      AppendWorldLine(builder, geometry, geometry.Local.Daylight)
      AppendWorldLines(builder, geometry, geometry.Local.TierBreaklines)
      AppendWorldLines(builder, geometry, geometry.Local.BermBreaklines)
      AppendWorldGrid(builder, geometry, geometry.Local.DesignGrid)
      AppendWorldGrid(builder, geometry, geometry.Local.GroundGrid)
      AppendWorldGrid(builder, geometry, geometry.Local.CoreDesignGrid)
      AppendWorldGrid(builder, geometry, geometry.Local.CoreGroundGrid)
      ' The literal tag records in the text that a road transition exists, ahead of its grids,
      ' guides, indices and quantities.
      If geometry.Local.RoadTransition IsNot Nothing Then
        builder.Append("road-transition:geometry|")
        AppendWorldGrid(builder, geometry, geometry.Local.RoadTransition.DesignGrid)
        AppendWorldGrid(builder, geometry, geometry.Local.RoadTransition.GroundGrid)
        AppendWorldLine(builder, geometry, geometry.Local.RoadTransition.ActiveLeftGuide)
        AppendWorldLine(builder, geometry, geometry.Local.RoadTransition.ActiveRightGuide)
        AppendWorldLine(builder, geometry, geometry.Local.RoadTransition.EffectiveTargetSection)
        AppendWorldLine(builder, geometry, geometry.Local.RoadTransition.OuterBoundary)
        ' Column indices go through AppendNumber as Double values, so an index of 3 is written as
        ' "3;".
        AppendNumber(builder, geometry.Local.RoadTransition.LeftCrestColumnIndex)
        AppendNumber(builder, geometry.Local.RoadTransition.RightCrestColumnIndex)
        AppendNumber(builder, geometry.Local.RoadTransition.EarthworkVolume)
        AppendNumber(builder, geometry.Local.RoadTransition.SurfaceArea)
      End If
      AppendWorldGrid(builder, geometry, geometry.Local.ToeTopGrid)
      AppendWorldGrid(builder, geometry, geometry.Local.ToeBottomGrid)
      AppendWorldGrid(builder, geometry, geometry.Local.RiprapTopGrid)
      AppendWorldGrid(builder, geometry, geometry.Local.RiprapBottomGrid)
      AppendWorldFacets(builder, geometry, geometry.Local.ToeFacets)
      AppendWorldFacets(builder, geometry, geometry.Local.RiprapFacets)
      For Each sideGeometry As BridgeConeToeSideGeometry In geometry.Local.ToeSideGeometries
        ' The side is written as its integer enum value in invariant culture.
        builder.Append("toe-side:").Append(CInt(sideGeometry.Side).ToString(CultureInfo.InvariantCulture)).Append("|")
        AppendNumber(builder, sideGeometry.FirstBoundaryRowIndex)
        AppendNumber(builder, sideGeometry.LastBoundaryRowIndex)
        AppendWorldGrid(builder, geometry, sideGeometry.ToeTopGrid)
        AppendWorldGrid(builder, geometry, sideGeometry.ToeBottomGrid)
        AppendWorldGrid(builder, geometry, sideGeometry.RiprapTopGrid)
        AppendWorldGrid(builder, geometry, sideGeometry.RiprapBottomGrid)
        AppendWorldFacets(builder, geometry, sideGeometry.ToeFacets)
        AppendWorldFacets(builder, geometry, sideGeometry.RiprapFacets)
        AppendNumber(builder, sideGeometry.ConcreteVolume)
        AppendNumber(builder, sideGeometry.RiprapVolume)
      Next
      If geometry.Local.ProtectionGeometry IsNot Nothing Then
        For Each protectionLayer In geometry.Local.ProtectionGeometry.LayerGeometries
          AppendWorldGrid(builder, geometry, protectionLayer.BottomGrid)
          AppendWorldGrid(builder, geometry, protectionLayer.TopGrid)
        Next
        AppendWorldGrid(builder, geometry, geometry.Local.ProtectionGeometry.FinishedSurfaceGrid)
      End If
      For Each stairGeometry In geometry.Local.StairGeometries
        builder.Append("stair:").Append(stairGeometry.StairId).Append("|")
        ' Only the anchor is converted to world coordinates. DirectionX and DirectionY are written
        ' exactly as stored.
        AppendPoint(builder, geometry.Frame.ToWorld(stairGeometry.Anchor.X, stairGeometry.Anchor.Y, stairGeometry.Anchor.Z))
        AppendNumber(builder, stairGeometry.DirectionX)
        AppendNumber(builder, stairGeometry.DirectionY)
        AppendNumber(builder, stairGeometry.Width)
        AppendNumber(builder, stairGeometry.StartSetback)
        AppendNumber(builder, stairGeometry.BuiltLength)
        AppendNumber(builder, stairGeometry.TerminalDrop)
        AppendNumber(builder, CInt(stairGeometry.ConstructionType))
        For Each bodyWedge In stairGeometry.BodyWedges
          AppendWorldLine(builder, geometry, bodyWedge.TopVertices)
          AppendWorldLine(builder, geometry, bodyWedge.BottomVertices)
          AppendNumber(builder, bodyWedge.Volume)
        Next
        For Each railSegment In stairGeometry.RailSegments
          ' Each rail segment is hashed as a two-point line from First to Last.
          AppendWorldLine(builder, geometry, New BridgeConeDesignPoint() {railSegment.First, railSegment.Last})
          AppendNumber(builder, railSegment.Diameter)
        Next
        For Each component In stairGeometry.Components
          builder.Append("component:").Append(component.Id).Append(":")
          builder.Append(component.Mark).Append(":")
          builder.Append(component.Role).Append(":")
          builder.Append(component.Material).Append("|")
          For Each solid In component.Solids
            AppendWorldLine(builder, geometry, solid.Vertices)
            For Each face In solid.Faces
              ' Face index lists are joined with commas, one face per '|' segment, so a change in
              ' topology changes the hash even when the vertices are identical.
              builder.Append(String.Join(",", face.Select(Function(index) index.ToString(CultureInfo.InvariantCulture)))).Append("|")
            Next
            AppendNumber(builder, solid.Volume)
          Next
          AppendNumber(builder, component.Volume)
          AppendNumber(builder, component.Mass)
        Next
      Next
      ' The source fingerprint of the support snapshot is included only when a snapshot exists.
      If geometry.SupportSubtractionSnapshot IsNot Nothing Then
        builder.Append("support-source:").Append(geometry.SupportSubtractionSnapshot.SourceFingerprint).Append("|")
      End If
      ' Subtracted parts are sorted by PartKey with ordinal comparison, so their stored order does
      ' not affect the hash. Every other collection here is hashed in its stored order.
      For Each subtractedPart In geometry.Local.SupportSubtractedParts.OrderBy(Function(item) item.PartKey, StringComparer.Ordinal)
        builder.Append("support-result:").Append(subtractedPart.PartKey).Append(":")
        builder.Append(CInt(subtractedPart.Kind).ToString(CultureInfo.InvariantCulture)).Append("|")
        For Each triangle In subtractedPart.FaceTriangles
          AppendWorldLine(builder, geometry, triangle)
        Next
        AppendNumber(builder, subtractedPart.GrossVolume)
        AppendNumber(builder, subtractedPart.NetVolume)
        AppendNumber(builder, subtractedPart.RemovedVolume)
      Next
      AppendNumber(builder, geometry.Local.SlopeArea)
      AppendNumber(builder, geometry.Local.EarthworkGrossVolume)
      AppendNumber(builder, geometry.Local.ProtectionVolumeEstimate)
      AppendNumber(builder, geometry.Local.ConcreteToeVolume)
      AppendNumber(builder, geometry.Local.RiprapVolume)
      AppendNumber(builder, geometry.Local.EarthworkRemovedVolume)
      AppendNumber(builder, geometry.Local.EarthworkNetVolume)
      AppendNumber(builder, geometry.Local.ConcreteToeRemovedVolume)
      AppendNumber(builder, geometry.Local.ConcreteToeNetVolume)
      AppendNumber(builder, geometry.Local.RiprapRemovedVolume)
      AppendNumber(builder, geometry.Local.RiprapNetVolume)
    Next
    ' SHA-256 is taken over the UTF-8 text. BitConverter produces dash-separated uppercase hex,
    ' and removing the dashes leaves a 64-character string.
    Using sha As SHA256 = SHA256.Create()
      Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(builder.ToString()))).Replace("-", String.Empty)
    End Using
  End Function

  ''' <summary>
  ''' Each cell is tagged "facet:", followed by its top and bottom triangles in world coordinates
  ''' and then its volume.
  ''' </summary>
  Private Shared Sub AppendWorldFacets(target As StringBuilder,
                                         geometry As BridgeConeWorldGeometry,
                                         cells As IEnumerable(Of BridgeConeTerrainConformingCell))
    For Each cell In cells
      target.Append("facet:")
      AppendWorldLine(target, geometry, cell.TopTriangle)
      AppendWorldLine(target, geometry, cell.BottomTriangle)
      AppendNumber(target, cell.Volume)
    Next
  End Sub

  Private Shared Sub AppendWorldLines(target As StringBuilder, geometry As BridgeConeWorldGeometry, lines As IEnumerable(Of List(Of BridgeConeDesignPoint)))
    For Each line In lines
      AppendWorldLine(target, geometry, line)
    Next
  End Sub

  ''' <summary>
  ''' A grid is written as its rows, each a separate bracketed line. There is no grid-level marker,
  ''' so an empty grid contributes nothing.
  ''' </summary>
  Private Shared Sub AppendWorldGrid(target As StringBuilder, geometry As BridgeConeWorldGeometry, grid As IEnumerable(Of List(Of BridgeConeDesignPoint)))
    AppendWorldLines(target, geometry, grid)
  End Sub

  ''' <summary>
  ''' A null boundary writes nothing. Otherwise the corners are written as one line in the order
  ''' NearLeft, FarLeft, FarRight, NearRight.
  ''' </summary>
  Private Shared Sub AppendWorldBoundary(target As StringBuilder, geometry As BridgeConeWorldGeometry, boundary As BridgeConeDesignCrestBoundary)
    If boundary Is Nothing Then Return
    AppendWorldLine(target, geometry, New BridgeConeDesignPoint() {boundary.NearLeft, boundary.FarLeft, boundary.FarRight, boundary.NearRight})
  End Sub

  ''' <summary>
  ''' Brackets delimit each line so that points from neighbouring lines cannot run together, and an
  ''' empty line still writes "[]". Each point is mapped from local to world coordinates through the
  ''' frame before it is written.
  ''' </summary>
  Private Shared Sub AppendWorldLine(target As StringBuilder, geometry As BridgeConeWorldGeometry, points As IEnumerable(Of BridgeConeDesignPoint))
    target.Append("["c)
    For Each point In points
      AppendPoint(target, geometry.Frame.ToWorld(point.X, point.Y, point.Z))
    Next
    target.Append("]"c)
  End Sub

  Private Shared Sub AppendPoint(target As StringBuilder, point As Vector3D)
    AppendNumber(target, point.X)
    AppendNumber(target, point.Y)
    AppendNumber(target, point.Z)
  End Sub

  ''' <summary>
  ''' The "R" round-trip format in invariant culture produces text that parses back to the same
  ''' Double and does not depend on the current locale's decimal separator. For example, 2.5 is
  ''' written as "2.5;".
  ''' </summary>
  Private Shared Sub AppendNumber(target As StringBuilder, value As Double)
    target.Append(value.ToString("R", CultureInfo.InvariantCulture)).Append(";"c)
  End Sub

  ''' <summary>
  ''' Writes the requested and effective ground and toe modes as integers, the fallback flag as 1 or
  ''' 0, and the reason, which is empty when absent. It then adds the fallback elevation and the
  ''' warning, which is empty when null, and ends with '|'. A null resolution gets its own "none"
  ''' marker.
  ''' </summary>
  Private Shared Sub AppendTerrainResolution(target As StringBuilder,
                                               resolution As BridgeConeTerrainResolution)
    If resolution Is Nothing Then
      target.Append("terrain-resolution:none|")
      Return
    End If
    target.Append("terrain-resolution:").
        Append(CInt(resolution.RequestedGroundMode).ToString(CultureInfo.InvariantCulture)).Append(",").
        Append(CInt(resolution.EffectiveGroundMode).ToString(CultureInfo.InvariantCulture)).Append(",").
        Append(CInt(resolution.RequestedToeMode).ToString(CultureInfo.InvariantCulture)).Append(",").
        Append(CInt(resolution.EffectiveToeMode).ToString(CultureInfo.InvariantCulture)).Append(",").
        Append(If(resolution.UsedFallback, "1", "0")).Append(",").
        Append(If(resolution.Reason.HasValue,
                  CInt(resolution.Reason.Value).ToString(CultureInfo.InvariantCulture),
                  String.Empty)).Append(",")
    ' When there is no fallback elevation, a lone ';' keeps the same field terminator that
    ' AppendNumber would have written.
    If resolution.FallbackElevation.HasValue Then
      AppendNumber(target, resolution.FallbackElevation.Value)
    Else
      target.Append(";")
    End If
    target.Append(If(resolution.Warning, String.Empty)).Append("|")
  End Sub

End Class
