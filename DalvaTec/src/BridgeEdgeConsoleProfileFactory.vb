' Builds edge-console cross-sections as closed rings of (Y, Z) points: a four-point parametric
' trapezoid, catalogue items checked against a fixed table of sizes, and reference sections with
' fillets added. FromRing copies one ring to stations at positions 0 and 1 and canonicalizes the
' result. AttachReference takes a reference profile, such as the one CreateSeriesReference
' returns, and deep-copies it. It then shifts the copy to a root point, mirrors it by sign and
' validates it.
Imports System.Globalization

Friend NotInheritable Class BridgeEdgeConsoleProfileFactory
    Friend Shared Function CreateParametric(ByVal widthM As Double, ByVal rootDepthM As Double, ByVal tipDepthM As Double, ByVal crossSlopeRatio As Double) As BridgeCustomBeamDefinition
        BridgeEdgeConsoleGeometry.Positive(widthM, "Ширина")
        BridgeEdgeConsoleGeometry.Positive(rootDepthM, "Толщина у корня")
        BridgeEdgeConsoleGeometry.Positive(tipDepthM, "Толщина края")
        BridgeEdgeConsoleGeometry.Finite(crossSlopeRatio, "Уклон")
        ' With width 1.0, slope 0.02 and tip depth 0.08, the ring is (0,0), (1,0.02), (1,-0.06),
        ' (0,-rootDepth), so the depth is measured downward from the sloped top edge.
        Return FromRing({
            New Double() {0.0, 0.0},
            New Double() {widthM, widthM * crossSlopeRatio},
            New Double() {widthM, widthM * crossSlopeRatio - tipDepthM},
            New Double() {0.0, -rootDepthM}})
    End Function

    Private Shared Function FromRing(ByVal points As IEnumerable(Of Double())) As BridgeCustomBeamDefinition
        Dim definition As New BridgeCustomBeamDefinition()
        ' The same ring sits at both ends, so the section is constant along the length. Select
        ' runs again for each station, so the two stations never share point objects.
        For Each position In {0.0, 1.0}
            definition.Stations.Add(New BridgeCustomBeamStation() With {.Position = position, .Outer = points.Select(Function(point) New BridgeCustomBeamPoint(point(0), point(1))).ToList()})
        Next
        Return BridgeCustomBeamGeometry.Canonicalize(definition)
    End Function

    Friend Shared Function CreateSeriesUmk(ByVal widthMm As Integer, ByVal lengthMarkCm As Integer) As BridgeEdgeConsoleItem
        Dim cornerWidths As Integer() = {350, 380, 390, 400, 580, 590, 600, 650}
        Dim plainWidths As Integer() = {780, 800, 850, 880, 1000, 1080, 1130, 1140, 1150, 1250, 1330, 1340, 1350, 1450}
        Dim lengthMarksOnlyForWidth As Integer() = {350, 380, 390, 400, 580, 650, 800, 880, 1130, 1140, 1150, 1250}
        ' AndAlso binds tighter than OrElse. The check fails if the width is not listed, or if the
        ' mark is not a standard one and is not 3300 paired with an allowed width. For example,
        ' 3300 with 350 passes, but 3300 with 1000 throws.
        If Not cornerWidths.Concat(plainWidths).Contains(widthMm) OrElse
           Not {1200, 1500, 1800, 2100, 2400}.Contains(lengthMarkCm) AndAlso
           (lengthMarkCm <> 3300 OrElse Not lengthMarksOnlyForWidth.Contains(widthMm)) Then
            Throw New ArgumentException("Такого сочетания УМК в серии 3.503.1-81, выпуск 1-2, чертёж 1-2-1 нет.")
        End If
        ' Width 850 with mark 1800 gives "УМК1800.85". The invariant culture keeps a dot in
        ' fractional widths on any locale.
        Dim name As String = "УМК" & lengthMarkCm.ToString() & "." & (widthMm / 10.0).ToString(CultureInfo.InvariantCulture)
        ' Corner widths get a tip as thick as the root (0.15). The other widths get 0.08. The mark
        ' is divided by 100, so 1800 becomes 18.0.
        Return New BridgeEdgeConsoleItem() With {.Name = name, .WidthM = widthMm / 1000.0, .RootDepthM = 0.15, .TipDepthM = If(cornerWidths.Contains(widthMm), 0.15, 0.08), .LengthM = lengthMarkCm / 100.0, .LengthMode = BridgeEdgeConsoleLengthMode.FixedLength, .SeriesPresetId = name, .SourceNote = "3.503.1-81, выпуск 1-2, чертёж 1-2-1. Геометрия сечения; армирование и недоразмеренные канавки не воспроизводятся."}
    End Function

    Friend Shared Function CreateSeriesReference(ByVal presetId As String) As BridgeEdgeConsoleReferenceProfile
        ' The index selects one column of the eight-entry parallel arrays below, which follow this
        ' same preset order. An unknown or Nothing id gives -1.
        Dim index As Integer = Array.IndexOf({"T75.15", "T150.15", "T75.35", "T150.35", "T75.60", "T150.60", "OB15", "OB60"}, presetId)
        If index < 0 Then
            Throw New ArgumentException("Неизвестное справочное сечение.")
        End If
        Dim maxWidths As Double() = {1.47, 2.27, 1.47, 2.27, 1.47, 2.27, 1.04, 1.23}
        Dim depths As Double() = {0.23, 0.23, 0.43, 0.43, 0.68, 0.68, 0.23, 0.68}
        Dim lowerLeft As Double() = {0.95, 1.7, 0.95, 1.7, 0.95, 1.7, 0.52, 0.71}
        Dim upperPoint As Double() = {1.23, 1.98, 1.225, 1.975, 1.225, 1.975, 0.8, 0.985}
        Dim lowerRoot As Double() = {0.955, 1.705, 0.962, 1.712, 0.97, 1.72, 0.525, 0.73}
        Dim lowerPoint As Double() = {1.205, 1.955, 1.177, 1.927, 1.14, 1.89, 0.775, 0.9}
        ' In these rings Z grows downward from 0 to the section depth. This is the opposite of
        ' CreateParametric.
        Dim points As New List(Of Double())
        points.Add(New Double() {0.0, 0.0})
        points.Add(New Double() {maxWidths(index), 0.0})
        points.Add(New Double() {maxWidths(index), 0.08})
        ' Sections deeper than 0.3 (the .35, .60 and OB60 presets) step to 0.12 instead of 0.08.
        points.Add(New Double() {upperPoint(index), If(depths(index) > 0.3, 0.12, 0.08)})
        points.Add(New Double() {lowerPoint(index), depths(index)})
        points.Add(New Double() {lowerRoot(index), depths(index)})
        points.Add(New Double() {lowerLeft(index), 0.08})
        ' Only the six T presets (indices 0–5) get the extra three-point notch near the root. OB
        ' presets close straight back to (0, 0.08).
        If index < 6 Then
            points.AddRange({New Double() {0.2, 0.08}, New Double() {0.19, 0.18}, New Double() {0.01, 0.18}})
        End If
        points.Add(New Double() {0.0, 0.08})
        Dim definition As BridgeCustomBeamDefinition = FromRing(points)
        Dim editor As New BridgeCustomBeamEditorModel(definition, 1.0)
        ' Each entry holds a vertex Y, a vertex Z, and the value passed to ApplyFillet.
        Dim fillets As New List(Of Double())
        fillets.Add(New Double() {lowerLeft(index), 0.08, 0.05})
        If index < 6 Then fillets.Add(New Double() {0.2, 0.08, 0.02})
        ' This adds two more fillets to the deepest presets only: T75.60, T150.60 and OB60.
        If depths(index) > 0.6 Then
            fillets.Add(New Double() {lowerRoot(index), depths(index), 0.02})
            fillets.Add(New Double() {lowerPoint(index), depths(index), 0.02})
        End If
        For Each fillet In fillets
            ' The vertex is looked up by coordinates, within 1e-8, in the editor's current station
            ' 0 on each pass. A vertex that is not found is skipped without error.
            Dim index1 As Integer = editor.Definition.Stations(0).Outer.FindIndex(Function(point) Math.Abs(point.Y - fillet(0)) < 0.00000001 AndAlso Math.Abs(point.Z - fillet(1)) < 0.00000001)
            If index1 >= 0 Then editor.ApplyFillet(0, index1, fillet(2))
        Next
        ' Even indices (T75) get a 0.75 passage and odd ones (T150) get 1.5. OB presets leave the
        ' passage, base length and setback as Nothing.
        Return New BridgeEdgeConsoleReferenceProfile() With {.Definition = editor.Definition, .Caption = presetId & " — основное сечение", .SourceNote = "3.503.1-81, выпуск 2-1, рис. 1. Справочное основное сечение; не полное изделие. Продольные уступы, локальные вырезы и армирование не воспроизводятся.", .IsFullProduct = False, .OverallWidthM = maxWidths(index), .OverallHeightM = depths(index), .PassageWidthM = If(index >= 6, CType(Nothing, Double?), If(index Mod 2 = 0, 0.75, 1.5)), .NominalBaseLengthM = If(index >= 6, CType(Nothing, Double?), 2.99), .RaisedPartEndSetbackM = If(index >= 6, CType(Nothing, Double?), 0.04)}
    End Function

    Friend Shared Function AttachReference(ByVal reference As BridgeEdgeConsoleReferenceProfile, ByVal rootYM As Double, ByVal rootZM As Double, ByVal outwardSign As Integer) As BridgeCustomBeamDefinition
        If reference Is Nothing OrElse reference.Definition Is Nothing Then Throw New ArgumentException("Справочное сечение отсутствует.")
        BridgeEdgeConsoleGeometry.Finite(rootYM, "Y корня")
        BridgeEdgeConsoleGeometry.Finite(rootZM, "Z корня")
        If Math.Abs(outwardSign) <> 1 Then Throw New ArgumentException("Направление наружу должно быть +1 или -1.")
        ' The JSON round trip yields an independent copy, so the caller's reference definition is
        ' left unmodified.
        Dim definition As BridgeCustomBeamDefinition = Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeCustomBeamDefinition)(
            Newtonsoft.Json.JsonConvert.SerializeObject(reference.Definition))
        For Each station As BridgeCustomBeamStation In definition.Stations
            ' The outer ring and every hole receive the same transform, which keeps the holes
            ' aligned with the outline.
            For Each ring As List(Of BridgeCustomBeamPoint) In New List(Of List(Of BridgeCustomBeamPoint)) From {station.Outer}.Concat(station.Holes)
                For Each point As BridgeCustomBeamPoint In ring
                    ' With rootY 0.2 and sign -1, Y 1.47 becomes -1.27. The root moves to Y = 0
                    ' and the section extends toward the chosen side.
                    point.Y = outwardSign * (point.Y - rootYM)
                    point.Z -= rootZM
                Next
            Next
        Next
        ' Validation runs on the shifted copy before canonicalizing. An invalid root therefore
        ' fails here rather than producing a definition.
        BridgeEdgeConsoleGeometry.ValidateRoot(definition)
        Return BridgeCustomBeamGeometry.Canonicalize(definition)
    End Function
End Class
