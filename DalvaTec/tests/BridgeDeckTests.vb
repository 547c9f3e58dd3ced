Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' Tests of the deck geometry functions, each computing an expected value by hand from simple
''' inputs: widths interpolated along the stations, cross-section elements chained outward from the
''' axis, leveling gap and validation.
''' </summary>
Public Class BridgeDeckGeometryTests

    <Fact>
    Public Sub WidthAtInterpolatesSortedPointsAndHoldsTheEnds()
        Dim element As New BridgeDeckElement() With {.Width = 3.0R}
        element.Widths.Add(New BridgeDeckWidthPoint(100.0R, 4.5R))
        element.Widths.Add(New BridgeDeckWidthPoint(0.0R, 3.5R))

        ' The points are added out of order (100 then 0) and must still be read by station: at 25
        ' the width is 3.5 + (4.5 - 3.5) * 25 / 100 = 3.75, and the element's own Width of 3.0 is
        ' not used once points exist.
        Assert.Equal(3.75R, BridgeDeckGeometry.WidthAt(element, 25.0R), 9)
        ' Stations outside the points take the nearest end width instead of extrapolating.
        Assert.Equal(3.5R, BridgeDeckGeometry.WidthAt(element, -10.0R))
        Assert.Equal(4.5R, BridgeDeckGeometry.WidthAt(element, 150.0R))
    End Sub

    <Fact>
    Public Sub BuildSectionChainsEachSideOutwardWithSlopesAndCurb()
        Dim section = BridgeDeckGeometry.BuildSection(BridgeDeckParameters.CreateDefault(), 50.0R, 100.0R)
        Dim left = section.Where(Function(item) item.Side = BridgeDeckSide.Left).ToList()
        Dim right = section.Where(Function(item) item.Side = BridgeDeckSide.Right).ToList()

        ' The default parameters give seven elements per side, so index 6 is the outermost on each
        ' side.
        Assert.Equal(14, section.Count)
        ' The first left element ends 1.375 left of the axis, falling at 2 percent from 100.0 to
        ' 100.0 - 0.0275.
        Assert.Equal(-1.375R, left(0).OuterOffset, 9)
        Assert.Equal(100.0R - 1.375R * 0.02R, left(0).OuterElevation, 9)
        ' Both sides end at the same distance, mirrored in sign.
        Assert.Equal(-15.375R, left(6).OuterOffset, 9)
        Assert.Equal(15.375R, right(6).OuterOffset, 9)
        ' The curb keeps its offset, rises 0.15 and the sidewalk starts from the raised level.
        Assert.Equal(left(5).InnerOffset, left(5).OuterOffset)
        Assert.Equal(left(5).InnerElevation + 0.15R, left(5).OuterElevation, 9)
        Assert.Equal(left(5).OuterElevation, left(6).InnerElevation)
        Assert.Equal(left(6).OuterElevation, right(6).OuterElevation, 9)
    End Sub

    <Fact>
    Public Sub BuildSectionSkipsDisabledElementsAndBreaksAReverseSlope()
        Dim parameters As New BridgeDeckParameters()
        parameters.Elements.Add(New BridgeDeckElement() With {.Side = BridgeDeckSide.Right, .Kind = BridgeDeckElementKind.Lane, .Enabled = False, .Width = 2.0R})
        parameters.Elements.Add(New BridgeDeckElement() With {
            .Side = BridgeDeckSide.Right, .Kind = BridgeDeckElementKind.Lane, .Enabled = True, .Width = 4.0R,
            .SlopePermille = 20.0R, .ReverseSlopeEnabled = True, .ReverseSlopeWidth = 1.0R, .ReverseSlopePermille = -30.0R})

        ' The disabled lane is skipped entirely, so only the enabled lane remains in the section.
        Dim only = Assert.Single(BridgeDeckGeometry.BuildSection(parameters, 10.0R, 50.0R))

        Assert.Equal(0.0R, only.InnerOffset)
        ' Width 4 less the reverse-slope width 1 puts the break at 3; the 20 permille slope over 3
        ' m raises 50 to 50.06.
        Assert.Equal(3.0R, only.BreakOffset, 9)
        Assert.Equal(50.06R, only.BreakElevation, 9)
        Assert.Equal(4.0R, only.OuterOffset, 9)
        ' The reverse part then falls 30 permille over the last 1 m: 50.06 - 0.03 = 50.03.
        Assert.Equal(50.03R, only.OuterElevation, 9)
    End Sub

    <Fact>
    Public Sub LevelingThicknessIsTheGapAndRefusesANegativeOne()
        ' The gap is the first value minus the second minus the third: 105.4 - 0.12 - 105.2 =
        ' 0.08; with 0.3 it would be -0.1, which throws.
        Assert.Equal(0.08R, BridgeDeckGeometry.GetLevelingThickness(105.4R, 0.12R, 105.2R), 9)
        Assert.Throws(Of ArgumentException)(Sub() BridgeDeckGeometry.GetLevelingThickness(105.4R, 0.3R, 105.2R))
    End Sub

    <Theory>
    <InlineData("duplicate id")>
    <InlineData("reversed stations")>
    <InlineData("surface not chosen")>
    <InlineData("curb reverse slope")>
    <InlineData("leveling not last")>
    <InlineData("repeated width station")>
    Public Sub ValidateRefusesBadInput(fault As String)
        ' Each case breaks exactly one rule of an otherwise valid default set, so the throw can
        ' only come from that rule.
        Dim parameters = BridgeDeckParameters.CreateDefault()
        Dim lane = parameters.Elements(2)
        Select Case fault
            Case "duplicate id" : parameters.Elements(3).Id = lane.Id
            ' Equal start and end stations are refused as well, not only reversed ones.
            Case "reversed stations" : parameters.EndStation = parameters.StartStation
            Case "surface not chosen" : parameters.ElevationSource = BridgeDeckElevationSource.RoadSurface
            Case "curb reverse slope" : parameters.Elements(5).ReverseSlopeEnabled = True
            Case "leveling not last"
                lane.Layers.Add(New BridgeDeckLayer() With {.Thickness = 0.0R, .IsLeveling = True})
                lane.Layers.Add(New BridgeDeckLayer() With {.Thickness = 0.1R})
            Case "repeated width station"
                lane.Widths.Add(New BridgeDeckWidthPoint(10.0R, 3.0R))
                lane.Widths.Add(New BridgeDeckWidthPoint(10.0R, 4.0R))
        End Select

        ' ThrowsAny also accepts exceptions derived from ArgumentException.
        Assert.ThrowsAny(Of ArgumentException)(Sub() BridgeDeckGeometry.Validate(parameters))
    End Sub

End Class

Public Class BridgeDeckParametersStoreTests

    <Fact>
    Public Sub SavedParametersReadBackFromTheAxisDictionary()
        Dim axis = NewAxis()
        Dim saved = BridgeDeckParameters.CreateDefault()
        saved.StartStation = 12.5R
        saved.Elements(2).Widths.Add(New BridgeDeckWidthPoint(20.0R, 4.0R))
        saved.Elements(2).Layers.Add(New BridgeDeckLayer() With {.Name = "asphalt", .Thickness = 0.11R})

        BridgeDeckParametersStore.SaveToAxis(axis, saved)
        Dim loaded = BridgeDeckParametersStore.LoadFromAxis(axis)

        ' Comparing the JSON of both objects checks every serialized property, including the added
        ' width point and layer, survives the round trip.
        Assert.Equal(JsonConvert.SerializeObject(saved), JsonConvert.SerializeObject(loaded))
    End Sub

    <Fact>
    Public Sub InvalidParametersLeaveTheAxisUntouched()
        Dim axis = NewAxis()
        Dim bad = BridgeDeckParameters.CreateDefault()
        bad.EndStation = -1.0R

        ' Validation happens before anything is written, so a refused save leaves no record and
        ' loading returns Nothing.
        Assert.Throws(Of ArgumentException)(Sub() BridgeDeckParametersStore.SaveToAxis(axis, bad))
        Assert.Null(BridgeDeckParametersStore.LoadFromAxis(axis))
    End Sub

    <Fact>
    Public Sub AStoredRecordOfAnotherVersionIsRefused()
        Dim axis = NewAxis()
        BridgeDeckParametersStore.SaveToAxis(axis, BridgeDeckParameters.CreateDefault())
        ' Only the stored Version string is changed, leaving the payload itself intact.
        axis.GetExtensionDictionary().GetDictionary(BridgeDeckParametersStore.DictionaryName).SetString("Version", "2")

        Dim parameters As BridgeDeckParameters = Nothing
        Dim message As String = Nothing
        ' A version mismatch is reported through the False result and message rather than by
        ' throwing.
        Assert.False(BridgeDeckParametersStore.TryLoadFromAxis(axis, parameters, message))
        Assert.Null(parameters)
        Assert.NotNull(message)
    End Sub

    ''' <summary>
    ''' Each payload lacks a key the contract needs or gives Version as a string; the string form is
    ''' refused even though its value matches the numeric 1 used elsewhere.
    ''' </summary>
    <Theory>
    <InlineData("{""Elements"":[]}")>
    <InlineData("{""Version"":""1"",""Elements"":[]}")>
    <InlineData("{""Version"":1}")>
    <InlineData("{""Version"":1,""Elements"":[{""Widths"":[],""Layers"":[]}]}")>
    <InlineData("{""Version"":1,""Elements"":[{""Id"":""a"",""Widths"":[],""Layers"":[{""Thickness"":0.1}]}]}")>
    Public Sub ContractRefusesAPayloadWithAMissingKey(payload As String)
        Assert.Throws(Of InvalidDataException)(Sub() BridgeDeckParametersStore.ValidateSerializedContract(payload))
    End Sub

End Class
