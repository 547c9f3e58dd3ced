' Saves and restores bridge-deck pavement schemes as JSON files, one scheme per file in a library
' directory, with the file named after the scheme. Save turns the current regions and zones into a
' template that is independent of ids: it refers to deck elements by their position among the
' elements on one side, and to slabs by a normalized name plus a side. Load reads and checks the
' template, then requires the target deck to have the same sequence of element kinds and enabled
' flags on each side. It then rebuilds regions and zones that point at the target's own elements
' and slabs. ValidateTemplate runs on both paths, and GetSchemePath keeps every file inside the
' library directory.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

Public NotInheritable Class BridgeRoadPavementSchemeLibrary
    ''' <summary>
    ''' The private constructor blocks instances, since every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' This value is written into every saved template. ValidateTemplate rejects any file whose
    ''' Version differs from it in either direction.
    ''' </summary>
    Private Const CurrentVersion As Integer = 1

    ''' <summary>
    ''' Returns the top-level *.json file names without their extension, sorted case-insensitively
    ''' in the current culture. A blank or missing directory gives an empty list rather than an
    ''' exception. The names come from the file names only; the name inside each file is checked
    ''' against the file name only when Load runs.
    ''' </summary>
    Public Shared Function GetNames(directory As String) As List(Of String)
        If String.IsNullOrWhiteSpace(directory) OrElse Not System.IO.Directory.Exists(directory) Then Return New List(Of String)
        Return System.IO.Directory.GetFiles(directory, "*.json", SearchOption.TopDirectoryOnly) _
            .Select(Function(filePath) Path.GetFileNameWithoutExtension(filePath)) _
            .Where(Function(name) Not String.IsNullOrWhiteSpace(name)) _
            .OrderBy(Function(name) name, StringComparer.CurrentCultureIgnoreCase) _
            .ToList()
    End Function

    Public Shared Sub Save(directory As String, name As String, deck As BridgeDeckParameters, parameters As BridgeSuperstructureParameters)
        If deck Is Nothing Then Throw New ArgumentNullException(NameOf(deck))
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))

        ' The path is resolved before geometry validation, so a bad name or directory fails before
        ' any other work is done.
        Dim filePath = GetSchemePath(directory, name)
        BridgeSuperstructureGeometry.Validate(deck, parameters)
        Dim template As New PavementTemplate With {
            .Version = CurrentVersion,
            .Name = name.Trim(),
            .LeftElements = CreateTopology(deck, BridgeDeckSide.Left),
            .RightElements = CreateTopology(deck, BridgeDeckSide.Right)
        }
        ' Maps a region id to its position in template.Regions, so a region shared by several
        ' zones is written once and regions without zones are not written at all. Example: zones A
        ' and B on region r1 and zone C on r2 give Regions [r1, r2] and RegionIndex values 0, 0
        ' and 1.
        Dim regionIndexes As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        For Each zone In parameters.ZoneLayers
            ' Single throws if a zone names a region id that is absent or appears more than once.
            Dim region = parameters.Regions.Single(Function(candidate) String.Equals(candidate.Id, zone.RegionId, StringComparison.Ordinal))
            Dim regionIndex As Integer
            If Not regionIndexes.TryGetValue(region.Id, regionIndex) Then
                regionIndex = template.Regions.Count
                regionIndexes.Add(region.Id, regionIndex)
                template.Regions.Add(CreateRegionTemplate(deck, region))
            End If

            Dim zoneTemplate As New PavementZoneTemplate With {
                .Name = zone.Name,
                .RegionIndex = regionIndex,
                .Support = zone.Support,
                .StartStation = zone.StartStation,
                .EndStation = zone.EndStation,
                .LevelingStartOffset = zone.LevelingStartOffset,
                .LevelingEndOffset = zone.LevelingEndOffset,
                .Layers = zone.Layers.Select(Function(layer) New PavementLayerTemplate With {
                    .Name = layer.Name,
                    .Thickness = layer.Thickness,
                    .IsLeveling = layer.IsLeveling
                }).ToList()
            }

            ' A slab id belongs only to this deck, so a slab zone records the slab's normalized
            ' name and the side of the slab's region instead. The count check makes sure that this
            ' pair picks out exactly one slab, which Load relies on to find it again.
            If zone.Support = BridgeDeckLayerSupport.SlabTop Then
                Dim slab = parameters.Slabs.Single(Function(candidate) String.Equals(candidate.Id, zone.SlabId, StringComparison.Ordinal))
                Dim slabRegion = parameters.Regions.Single(Function(candidate) String.Equals(candidate.Id, slab.RegionId, StringComparison.Ordinal))
                Dim slabName = NormalizeSlabName(slab.Name)
                If String.IsNullOrWhiteSpace(slabName) Then Throw New InvalidDataException("Зона по плите не содержит однозначный селектор монолитной плиты.")
                ' Counts slabs whose region is on the same side and whose normalized name matches.
                ' Example: "Slab 1" and "slab  1" on the left side both normalize to "SLAB 1", so
                ' the count is 2 and Save throws.
                If parameters.Slabs.AsEnumerable.Count(Function(candidate) parameters.Regions.Single(Function(candidateRegion) String.Equals(candidateRegion.Id, candidate.RegionId, StringComparison.Ordinal)).Side = slabRegion.Side AndAlso
                                              String.Equals(NormalizeSlabName(candidate.Name), slabName, StringComparison.Ordinal)) <> 1 Then _
                    Throw New InvalidOperationException($"Для зоны «{zone.Name}» должна существовать ровно одна монолитная плита «{slabName}» на выбранной стороне.")
                zoneTemplate.SlabName = slabName
                zoneTemplate.SlabSide = slabRegion.Side
            End If

            template.Zones.Add(zoneTemplate)
        Next

        ' The template is checked by the same rules Load applies before anything is written, so a
        ' scheme that fails those checks is never written to disk.
        ValidateTemplate(template)
        System.IO.Directory.CreateDirectory(directory)
        Dim content = JsonConvert.SerializeObject(template, Formatting.Indented)
        ' Uses UTF-8 without a byte order mark and replaces any existing file of the same name.
        File.WriteAllText(filePath, content, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Builds and returns a new parameters object. It works on the output of
    ''' BridgeSuperstructureParametersStore.Clone rather than on targetParameters directly.
    ''' </summary>
    Public Shared Function Load(directory As String, name As String, targetDeck As BridgeDeckParameters, targetParameters As BridgeSuperstructureParameters) As BridgeSuperstructureParameters
        If targetDeck Is Nothing Then Throw New ArgumentNullException(NameOf(targetDeck))
        If targetParameters Is Nothing Then Throw New ArgumentNullException(NameOf(targetParameters))

        Dim filePath = GetSchemePath(directory, name)
        If Not File.Exists(filePath) Then Throw New FileNotFoundException("Схема дорожной одежды не найдена.", filePath)

        Dim template As PavementTemplate
        Try
            ' MissingMemberHandling.Error makes any unknown JSON property fail deserialization,
            ' and that failure is rewrapped below as a corrupt-scheme error.
            Dim settings As New JsonSerializerSettings With {.MissingMemberHandling = MissingMemberHandling.Error}
            template = JsonConvert.DeserializeObject(Of PavementTemplate)(File.ReadAllText(filePath, Encoding.UTF8), settings)
            ValidateTemplate(template)
        Catch ex As InvalidDataException
            Throw
        Catch ex As Exception
            Throw New InvalidDataException("Схема дорожной одежды повреждена.", ex)
        End Try

        ' The stored name must equal the trimmed requested name under ordinal comparison, so a
        ' file that has been renamed or copied under another name is rejected.
        If Not String.Equals(template.Name, name.Trim(), StringComparison.Ordinal) Then _
            Throw New InvalidDataException("Имя схемы дорожной одежды не совпадает с именем файла.")
        ' Regions store element positions rather than ids. A different count, kind or enabled flag
        ' on either side would make those positions point at the wrong elements, so the load stops
        ' here.
        EnsureTopologyMatches(template.LeftElements, TargetElements(targetDeck, BridgeDeckSide.Left), BridgeDeckSide.Left)
        EnsureTopologyMatches(template.RightElements, TargetElements(targetDeck, BridgeDeckSide.Right), BridgeDeckSide.Right)

        Dim target = BridgeSuperstructureParametersStore.Clone(targetParameters)
        BridgeSuperstructureGeometry.Validate(targetDeck, target)
        ' The result keeps the target's slabs and only the regions that hold slabs. Every other
        ' target region and every target zone is dropped and replaced by the template's regions
        ' and zones.
        Dim result As New BridgeSuperstructureParameters With {.Slabs = target.Slabs}
        Dim slabRegionIds = New HashSet(Of String)(result.Slabs.Select(Function(slab) slab.RegionId), StringComparer.Ordinal)
        result.Regions = target.Regions.Where(Function(region) slabRegionIds.Contains(region.Id)).ToList()
        Dim elementsBySide = New Dictionary(Of BridgeDeckSide, List(Of BridgeDeckElement)) From {
            {BridgeDeckSide.Left, TargetElements(targetDeck, BridgeDeckSide.Left)},
            {BridgeDeckSide.Right, TargetElements(targetDeck, BridgeDeckSide.Right)}
        }
        ' Holds only the regions built from the template, in template order, so
        ' zoneTemplate.RegionIndex indexes it directly. result.Regions cannot be used for this
        ' because the slab regions come first in it.
        Dim regions As New List(Of BridgeDeckRegionParameters)

        For Each regionTemplate In template.Regions
            ' The indexes were bounds-checked by ValidateTemplate against the template's element
            ' counts, and EnsureTopologyMatches made those counts equal to the target's counts.
            Dim elements = elementsBySide(regionTemplate.Side)
            Dim region As New BridgeDeckRegionParameters With {
                .Name = regionTemplate.Name,
                .Side = regionTemplate.Side,
                .InnerElementId = elements(regionTemplate.InnerElementIndex).Id,
                .OuterElementId = elements(regionTemplate.OuterElementIndex).Id,
                .TrimFromInner = regionTemplate.TrimFromInner,
                .TrimFromOuter = regionTemplate.TrimFromOuter
            }
            regions.Add(region)
            result.Regions.Add(region)
        Next

        For Each zoneTemplate In template.Zones
            Dim zone As New BridgeDeckZoneParameters With {
                .Name = zoneTemplate.Name,
                .RegionId = regions(zoneTemplate.RegionIndex).Id,
                .Support = zoneTemplate.Support,
                .SlabId = String.Empty,
                .StartStation = zoneTemplate.StartStation,
                .EndStation = zoneTemplate.EndStation,
                .LevelingStartOffset = zoneTemplate.LevelingStartOffset,
                .LevelingEndOffset = zoneTemplate.LevelingEndOffset,
                .Layers = zoneTemplate.Layers.Select(Function(layer) New BridgeDeckLayer With {
                    .Name = layer.Name,
                    .Thickness = layer.Thickness,
                    .IsLeveling = layer.IsLeveling
                }).ToList()
            }

            ' Finds the slab again using the same side-plus-normalized-name rule that Save
            ' enforced. The target may still have zero or several matches, which is rejected just
            ' below.
            If zone.Support = BridgeDeckLayerSupport.SlabTop Then
                Dim candidates = result.Slabs.
                    Where(Function(slab)
                              Return result.Regions.Single(Function(region) String.Equals(region.Id, slab.RegionId, StringComparison.Ordinal)).Side = zoneTemplate.SlabSide AndAlso
                                     String.Equals(NormalizeSlabName(slab.Name), zoneTemplate.SlabName, StringComparison.Ordinal)
                          End Function).
                    ToList()
                If candidates.Count <> 1 Then _
                    Throw New InvalidOperationException($"Для зоны «{zoneTemplate.Name}» должна существовать ровно одна монолитная плита «{zoneTemplate.SlabName}» на выбранной стороне.")
                zone.SlabId = candidates(0).Id
            End If

            result.ZoneLayers.Add(zone)
        Next

        ' The assembled result is validated against the target deck, and any exception reaches the
        ' caller before a result is returned.
        BridgeSuperstructureGeometry.Validate(targetDeck, result)
        Return result
    End Function

    ''' <summary>
    ''' Records only the kind and enabled flag of each element, in side order; the topology check on
    ''' load relies on this shape.
    ''' </summary>
    Private Shared Function CreateTopology(deck As BridgeDeckParameters, side As BridgeDeckSide) As List(Of PavementElementTemplate)
        Dim elements = TargetElements(deck, side)
        Return elements.Select(Function(element) New PavementElementTemplate With {
            .Kind = element.Kind,
            .Enabled = element.Enabled
        }).ToList()
    End Function

    ''' <summary>
    ''' Null entries are skipped and the order of deck.Elements is kept, so an index means a
    ''' position within one side. Example: elements L1, R1, L2 give the left list [L1, L2], where L2
    ''' has index 1.
    ''' </summary>
    Private Shared Function TargetElements(deck As BridgeDeckParameters, side As BridgeDeckSide) As List(Of BridgeDeckElement)
        If deck.Elements Is Nothing Then Throw New InvalidOperationException("Список элементов мостового полотна отсутствует.")
        Return deck.Elements.Where(Function(element) element IsNot Nothing AndAlso element.Side = side).ToList()
    End Function

    Private Shared Function CreateRegionTemplate(deck As BridgeDeckParameters, region As BridgeDeckRegionParameters) As PavementRegionTemplate
        Dim elements = TargetElements(deck, region.Side)
        ' FindIndex returns -1 when no element has the id, which the check below turns into an
        ' exception.
        Dim innerIndex = elements.FindIndex(Function(element) String.Equals(element.Id, region.InnerElementId, StringComparison.Ordinal))
        Dim outerIndex = elements.FindIndex(Function(element) String.Equals(element.Id, region.OuterElementId, StringComparison.Ordinal))
        If innerIndex < 0 OrElse outerIndex < 0 Then Throw New InvalidOperationException("Границы области дорожной одежды отсутствуют в полотне.")
        Return New PavementRegionTemplate With {
            .Name = region.Name,
            .Side = region.Side,
            .InnerElementIndex = innerIndex,
            .OuterElementIndex = outerIndex,
            .TrimFromInner = region.TrimFromInner,
            .TrimFromOuter = region.TrimFromOuter
        }
    End Function

    ''' <summary>
    ''' Compares the two sides position by position, first by count and then by kind and enabled
    ''' flag.
    ''' </summary>
    Private Shared Sub EnsureTopologyMatches(expected As List(Of PavementElementTemplate), actual As List(Of BridgeDeckElement), side As BridgeDeckSide)
        If expected.Count <> actual.Count Then _
            Throw New InvalidOperationException("Состав элементов полотна на стороне «" & side.ToString() & "» не соответствует схеме.")
        For index = 0 To expected.Count - 1
            If expected(index).Kind <> actual(index).Kind OrElse expected(index).Enabled <> actual(index).Enabled Then _
                Throw New InvalidOperationException("Порядок, типы или состояние элементов полотна не соответствуют схеме.")
        Next
    End Sub

    Private Shared Sub ValidateTemplate(template As PavementTemplate)
        If template Is Nothing OrElse template.Version <> CurrentVersion Then Throw New InvalidDataException("Неподдерживаемая версия схемы дорожной одежды.")
        If String.IsNullOrWhiteSpace(template.Name) OrElse template.LeftElements Is Nothing OrElse template.RightElements Is Nothing OrElse template.Regions Is Nothing OrElse template.Zones Is Nothing Then _
            Throw New InvalidDataException("Схема дорожной одежды неполна.")
        For Each element In template.LeftElements.Concat(template.RightElements)
            If element Is Nothing OrElse Not [Enum].IsDefined(GetType(BridgeDeckElementKind), element.Kind) Then _
                Throw New InvalidDataException("Схема содержит неизвестный тип элемента полотна.")
        Next

        For Each region In template.Regions
            ' A region whose side is not Left is bounded by the right-side count. Null regions are
            ' allowed through here and are rejected by the first test of the next condition.
            Dim elementCount = If(region IsNot Nothing AndAlso region.Side = BridgeDeckSide.Left, template.LeftElements.Count, template.RightElements.Count)
            ' Requires 0 <= inner index <= outer index < the side's element count. TrimFromInner
            ' must be finite and non-negative; TrimFromOuter must only be finite.
            If region Is Nothing OrElse Not [Enum].IsDefined(GetType(BridgeDeckSide), region.Side) OrElse region.InnerElementIndex < 0 OrElse
               region.OuterElementIndex < region.InnerElementIndex OrElse region.OuterElementIndex >= elementCount OrElse
               Not IsFinite(region.TrimFromInner) OrElse Not IsFinite(region.TrimFromOuter) OrElse region.TrimFromInner < 0.0 Then _
                Throw New InvalidDataException("Границы области в схеме дорожной одежды некорректны.")
        Next

        For Each zone In template.Zones
            If zone Is Nothing OrElse zone.RegionIndex < 0 OrElse zone.RegionIndex >= template.Regions.Count OrElse
               Not [Enum].IsDefined(GetType(BridgeDeckLayerSupport), zone.Support) OrElse zone.Layers Is Nothing Then _
                Throw New InvalidDataException("Зона в схеме дорожной одежды некорректна.")
            ' Stations are optional. When both are given, the end must lie strictly after the
            ' start, so 10 to 10 is rejected.
            If (zone.StartStation.HasValue AndAlso Not IsFinite(zone.StartStation.Value)) OrElse
               (zone.EndStation.HasValue AndAlso Not IsFinite(zone.EndStation.Value)) OrElse
               Not IsFinite(zone.LevelingStartOffset) OrElse Not IsFinite(zone.LevelingEndOffset) OrElse
               (zone.StartStation.HasValue AndAlso zone.EndStation.HasValue AndAlso zone.EndStation.Value <= zone.StartStation.Value) Then _
                Throw New InvalidDataException("Продольные границы зоны в схеме дорожной одежды некорректны.")
            If zone.Support = BridgeDeckLayerSupport.SlabTop Then
                If String.IsNullOrWhiteSpace(zone.SlabName) OrElse Not [Enum].IsDefined(GetType(BridgeDeckSide), zone.SlabSide) Then _
                    Throw New InvalidDataException("Зона по плите не содержит однозначный селектор монолитной плиты.")
            End If

            ' Fixed layers need a positive thickness. A leveling layer may have zero thickness but
            ' must be the last layer. Example: [40, 60, leveling 0] passes, while [leveling 0, 40]
            ' fails.
            Dim levelingCount = 0
            For index = 0 To zone.Layers.Count - 1
                Dim layer = zone.Layers(index)
                If layer Is Nothing OrElse Not IsFinite(layer.Thickness) Then
                    Throw New InvalidDataException("Слой в схеме дорожной одежды некорректен.")
                End If

                If layer.IsLeveling Then
                    levelingCount += 1
                    If layer.Thickness < 0.0 OrElse index <> zone.Layers.Count - 1 Then _
                        Throw New InvalidDataException("Выравнивающий слой должен быть последним.")
                ElseIf layer.Thickness <= 0.0 Then
                    Throw New InvalidDataException("Толщина фиксированного слоя должна быть положительной.")
                End If
            Next

            If levelingCount > 1 Then _
                Throw New InvalidDataException("Допускается только один выравнивающий слой.")
        Next
    End Sub

    ''' <summary>
    ''' Splitting with a Nothing separator splits on any whitespace. The pieces are rejoined with
    ''' single spaces and uppercased invariantly, so "  slab   a " becomes "SLAB A".
    ''' </summary>
    Private Shared Function NormalizeSlabName(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty
        Return String.Join(" ", value.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Rejects NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Private Shared Function GetSchemePath(directory As String, name As String) As String
        If String.IsNullOrWhiteSpace(directory) Then Throw New ArgumentException("Каталог библиотеки схем не задан.", NameOf(directory))
        If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentException("Имя схемы не задано.", NameOf(name))

        Dim schemeName = name.Trim()
        ' Rejects "." and "..", names with characters that are invalid in a file name, and names
        ' that carry any directory part.
        If schemeName = "." OrElse schemeName = ".." OrElse schemeName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse
           Not String.Equals(schemeName, Path.GetFileName(schemeName), StringComparison.Ordinal) Then _
            Throw New ArgumentException("Имя схемы содержит недопустимые символы.", NameOf(name))

        Dim root = Path.GetFullPath(directory)
        Dim filePath = Path.GetFullPath(Path.Combine(root, schemeName & ".json"))
        ' The trailing separator stops a sibling directory such as "lib2" from matching the root
        ' "lib". The prefix test ignores case.
        Dim rootPrefix = root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & CStr(Path.DirectorySeparatorChar)
        If Not filePath.StartsWith(rootPrefix, StringComparison.OrdinalIgnoreCase) Then _
            Throw New ArgumentException("Имя схемы выходит за пределы каталога библиотеки.", NameOf(name))
        Return filePath
    End Function

    ''' <summary>
    ''' Defines the JSON file format through its property names. Because unknown members are an
    ''' error on load, renaming a property makes existing files fail to load.
    ''' </summary>
    Private NotInheritable Class PavementTemplate
        Public Property Version As Integer
        Public Property Name As String
        ''' <summary>
        ''' These lists start empty, but an explicit null in the file can still leave them Nothing,
        ''' which ValidateTemplate checks for.
        ''' </summary>
        Public Property LeftElements As New List(Of PavementElementTemplate)
        Public Property RightElements As New List(Of PavementElementTemplate)
        Public Property Regions As New List(Of PavementRegionTemplate)
        Public Property Zones As New List(Of PavementZoneTemplate)
    End Class

    Private NotInheritable Class PavementElementTemplate
        Public Property Kind As BridgeDeckElementKind
        Public Property Enabled As Boolean
    End Class

    Private NotInheritable Class PavementRegionTemplate
        Public Property Name As String
        Public Property Side As BridgeDeckSide
        ''' <summary>
        ''' These are positions in the list of same-side elements that TargetElements returns, not
        ''' element ids.
        ''' </summary>
        Public Property InnerElementIndex As Integer
        Public Property OuterElementIndex As Integer
        Public Property TrimFromInner As Double
        Public Property TrimFromOuter As Double
    End Class

    Private NotInheritable Class PavementZoneTemplate
        Public Property Name As String
        Public Property RegionIndex As Integer
        Public Property Support As BridgeDeckLayerSupport
        ''' <summary>
        ''' SlabName and SlabSide are set and checked only when Support is SlabTop.
        ''' </summary>
        Public Property SlabName As String
        Public Property SlabSide As BridgeDeckSide
        Public Property StartStation As Double?
        Public Property EndStation As Double?
        Public Property LevelingStartOffset As Double
        Public Property LevelingEndOffset As Double
        Public Property Layers As New List(Of PavementLayerTemplate)
    End Class

    Private NotInheritable Class PavementLayerTemplate
        Public Property Name As String
        Public Property Thickness As Double
        Public Property IsLeveling As Boolean
    End Class
End Class
