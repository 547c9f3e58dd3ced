''' <summary>
''' Holds a fixed table from help topic id to a screenshot frame name and the relative rectangles to
''' highlight on that frame. Lookups go through TryGet only.
''' </summary>
Friend NotInheritable Class BridgeHelpIllustrationMap
    ''' <summary>
    ''' Built once by the shared field initializer, before the class is first used. If CreateEntries
    ''' throws, for example because Add meets a key already present, the runtime raises
    ''' TypeInitializationException. Every later use of the class in the same application domain
    ''' then fails too, not just the one lookup.
    ''' </summary>
    Private Shared ReadOnly Entries As Dictionary(Of String, Entry) = CreateEntries()

    ''' <summary>
    ''' Private constructor, because every member is Shared and no instance is needed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Looks up a help topic by id. On a hit it returns True, the frame name and a private copy of
    ''' that topic's highlight rectangles. On a miss it returns False and leaves both ByRef
    ''' arguments as they were.
    ''' </summary>
    Friend Shared Function TryGet(id As String,
                                  ByRef frame As String,
                                  ByRef hotspots As System.Drawing.RectangleF()) As Boolean
        ' TryGetValue fills this through a ByRef argument. Starting from Nothing keeps the
        ' variable definitely assigned on both paths.
        Dim found As Entry = Nothing
        ' On a miss the method returns before assigning frame or hotspots. The ByRef arguments
        ' keep whatever the caller passed in, so callers must test the return value rather than
        ' inspect the outputs. A Nothing id makes Dictionary.TryGetValue throw
        ' ArgumentNullException instead of returning False.
        If Not Entries.TryGetValue(id, found) Then
            ' Nothing is written to frame or hotspots on this path.
            Return False
        End If

        ' The frame name is a String, which is immutable, so it is handed out directly with no
        ' copy.
        frame = found.Frame
        ' Array.Clone returns Object, so DirectCast restores the array type. The copy is a new
        ' array of the same length. RectangleF is a structure, so each element is copied by value.
        ' A caller can write to or replace items in the returned array without changing the shared
        ' table or what the next caller sees.
        hotspots = DirectCast(found.Hotspots.Clone(), System.Drawing.RectangleF())
        ' True is reached only after both ByRef arguments have been written, so a True result
        ' means frame and hotspots both hold this entry's data. For "parameters.identity" hotspots
        ' comes back with Length 3, and for "create" with Length 1.
        Return True
    End Function

    ''' <summary>
    ''' Builds the whole topic table in one pass. Each key must appear only once, because
    ''' Dictionary.Add throws on a duplicate. Keys are lowercase, dot-separated topic ids. Values
    ''' name a screenshot frame with hyphenated words and carry at least one rectangle.
    ''' </summary>
    Private Shared Function CreateEntries() As Dictionary(Of String, Entry)
        ' Ordinal comparison matches keys character by character, case-sensitive and independent
        ' of the current culture. "Create" or "create " will not find "create". Callers must pass
        ' ids exactly as written below.
        Dim result As Dictionary(Of String, Entry) = New Dictionary(Of String, Entry)(StringComparer.Ordinal)

        ' Rectangles are relative to the frame: X and Y give the top-left corner, and Width and
        ' Height the size, each as a fraction of the frame. For "create.confirm" below, the right
        ' edge is 0.5775862 + 0.3413793 = 0.9189655 and the bottom is 0.8435897 + 0.1128205 =
        ' 0.9564102. Drawn over a frame shown at 1000 by 500 pixels, that box starts at about
        ' (577.6, 421.8) and is about 341.4 by 56.4 pixels.
        result.Add("create", New Entry("create-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00689655F, 0.06923077F, 0.9862069F, 0.9205128F)}))
        ' Same frame and rectangle as "create", so the two lines must change together. The box
        ' spans X 0.00689655 to 0.99310345 and Y 0.06923077 to 0.98974357, which leaves a deeper
        ' margin at the top than the 0.0102564 at the bottom.
        result.Add("create.requirements", New Entry("create-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00689655F, 0.06923077F, 0.9862069F, 0.9205128F)}))
        ' This is a centred band. The left margin is 0.07068966, and the right edge at 0.07068966
        ' + 0.8586207 = 0.92931036 leaves 0.07068964 on the right. Vertically it runs from
        ' 0.4615385 to 0.5333334.
        result.Add("create.model", New Entry("create-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.07068966F, 0.4615385F, 0.8586207F, 0.07179487F)}))
        ' Shares Y 0.8435897 and Height 0.1128205 with "create.cancel", so the two boxes sit on
        ' one row with this one on the right.
        result.Add("create.confirm", New Entry("create-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5775862F, 0.8435897F, 0.3413793F, 0.1128205F)}))
        ' This box ends at 0.3862069 + 0.1948276 = 0.5810345, past the 0.5775862 where
        ' "create.confirm" starts, so the two highlights overlap by 0.0034483. Moving either one
        ' alone can open a gap or widen the overlap.
        result.Add("create.cancel", New Entry("create-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3862069F, 0.8435897F, 0.1948276F, 0.1128205F)}))

        ' Each group key without a dot, and most ".requirements" keys, cover almost the whole
        ' frame. Here X runs from 0.00338983 to 0.00338983 + 0.9932203 = 0.9966101, leaving
        ' 0.00338983 at each side. Y runs from 0.03 to 0.03 + 0.9655555 = 0.9955555, leaving 0.03
        ' at the top and 0.0044445 at the bottom.
        result.Add("parameters", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00338983F, 0.03F, 0.9932203F, 0.9655555F)}))
        ' A topic may list several rectangles. Callers receive all of them, in the order written
        ' here. These three sit on one row: two at Y 0.1644444 and the third at 0.1666667.
        result.Add("parameters.identity", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1313559F, 0.1644444F, 0.2864407F, 0.03666667F), New System.Drawing.RectangleF(0.509322F, 0.1644444F, 0.2228814F, 0.03666667F), New System.Drawing.RectangleF(0.8423729F, 0.1666667F, 0.1262712F, 0.03111111F)}))
        ' The first box is 0.03666667 tall and the other two are 0.04444445. Each box starts
        ' slightly before the previous one ends: 0.08220339 + 0.2601695 = 0.34237289 against
        ' 0.340678, and 0.340678 + 0.1101695 = 0.4508475 against 0.4491525, an overlap of about
        ' 0.0017 each time.
        result.Add("parameters.scheme", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.08220339F, 0.2288889F, 0.2601695F, 0.03666667F), New System.Drawing.RectangleF(0.340678F, 0.2288889F, 0.1101695F, 0.04444445F), New System.Drawing.RectangleF(0.4491525F, 0.2288889F, 0.1101695F, 0.04444445F)}))
        ' On the same row as "parameters.scheme" (Y 0.2288889). The two boxes have the same size.
        ' The first ends at 0.6211864 + 0.07372881 = 0.69491521, which leaves a gap of 0.12881359
        ' before the second starts at 0.8237288.
        result.Add("parameters.range", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.6211864F, 0.2288889F, 0.07372881F, 0.03555556F), New System.Drawing.RectangleF(0.8237288F, 0.2288889F, 0.07372881F, 0.03555556F)}))
        ' Starts at the same X, 0.08220339, as the first "parameters.scheme" box, one row lower at
        ' Y 0.2711111. It has the same Width as the first "parameters.levels" box.
        result.Add("parameters.axis", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.08220339F, 0.2711111F, 0.2194915F, 0.03666667F)}))
        ' On the same row as "parameters.axis". The second box is the wider one and ends at
        ' 0.6745763 + 0.2940678 = 0.9686441.
        result.Add("parameters.levels", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3677966F, 0.2711111F, 0.2194915F, 0.03666667F), New System.Drawing.RectangleF(0.6745763F, 0.2711111F, 0.2940678F, 0.03666667F)}))
        ' "parameters.cross_section", "parameters.types" and "parameters.rows" carry the same box,
        ' so all three must change together. It spans X 0.02966102 to 0.78898302 and Y 0.4777778
        ' to exactly 0.69.
        result.Add("parameters.cross_section", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02966102F, 0.4777778F, 0.759322F, 0.2122222F)}))
        result.Add("parameters.types", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02966102F, 0.4777778F, 0.759322F, 0.2122222F)}))
        ' Third copy of that box. Its bottom edge at 0.69 is the Y where the second
        ' "parameters.widening" box begins.
        result.Add("parameters.rows", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02966102F, 0.4777778F, 0.759322F, 0.2122222F)}))
        ' The first box is taller, 0.06 from Y 0.3577778. The other two share Y 0.36, Height
        ' 0.03111111 and Width 0.08728813, and the gap between them is 0.8745763 - 0.80932203 =
        ' 0.06525427.
        result.Add("parameters.drain", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.440678F, 0.3577778F, 0.209322F, 0.06F), New System.Drawing.RectangleF(0.7220339F, 0.36F, 0.08728813F, 0.03111111F), New System.Drawing.RectangleF(0.8745763F, 0.36F, 0.08728813F, 0.03111111F)}))
        ' The first box has the same Y and Height as the cross_section box and starts at
        ' 0.7855932, inside that box's right edge of 0.78898302, so the two overlap by 0.00338982.
        ' The third box spans X 0.02711864 to 0.97288134 and Y 0.7222222 to 0.8977778.
        result.Add("parameters.widening", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.7855932F, 0.4777778F, 0.1847458F, 0.2122222F), New System.Drawing.RectangleF(0.1762712F, 0.69F, 0.1169492F, 0.03555556F), New System.Drawing.RectangleF(0.02711864F, 0.7222222F, 0.9457627F, 0.1755556F)}))
        ' Covers X 0.7923729 to 0.9601695 and Y 0.9322222 to 0.98111109, near the bottom-right
        ' corner of the frame. "rack_constructor.validation" uses the same X and Width on another
        ' frame, so the matching numbers do not mean a shared image.
        result.Add("parameters.build", New Entry("parameters-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.7923729F, 0.9322222F, 0.1677966F, 0.04888889F)}))

        ' The clip topics use their own frame. Their rectangles are fractions of that frame, not
        ' of parameters-main, so values cannot be copied between the two frames.
        result.Add("parameters.clip", New Entry("parameters-clip", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00487805F, 0.06F, 0.9902439F, 0.9311111F)}))
        ' The first three boxes share Y 0.5288889 and Height 0.08888889, with gaps of about 0.0024
        ' between them: 0.0597561 + 0.1926829 = 0.252439 against 0.254878, and 0.4621951 against
        ' 0.4646342. The fourth box sits lower at Y 0.8644444 and ends at X 0.9426829.
        result.Add("parameters.clip_actions", New Entry("parameters-clip", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0597561F, 0.5288889F, 0.1926829F, 0.08888889F), New System.Drawing.RectangleF(0.254878F, 0.5288889F, 0.2073171F, 0.08888889F), New System.Drawing.RectangleF(0.4646342F, 0.5288889F, 0.1439024F, 0.08888889F), New System.Drawing.RectangleF(0.7012195F, 0.8644444F, 0.2414634F, 0.09777778F)}))

        ' The first rectangle is shared by "parameters.rotate", "parameters.move" and
        ' "parameters.vector". "parameters.move" also reuses the box that
        ' "parameters.transform_actions" lists first.
        result.Add("parameters.rotate", New Entry("parameters-position", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3578125F, 0.3716667F, 0.5734375F, 0.055F), New System.Drawing.RectangleF(0.3578125F, 0.4566667F, 0.5734375F, 0.05333333F)}))
        ' Its second box spans X 0.3625 to 0.703125 and Y 0.725 to 0.79.
        result.Add("parameters.move", New Entry("parameters-position", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3578125F, 0.3716667F, 0.5734375F, 0.055F), New System.Drawing.RectangleF(0.3625F, 0.725F, 0.340625F, 0.065F)}))
        ' The second and third boxes share X 0.3609375 and Width 0.5671875 and are stacked at Y
        ' 0.5466667 and 0.6333333. The second ends at 0.5933334, which leaves a gap of 0.04 before
        ' the third.
        result.Add("parameters.vector", New Entry("parameters-position", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3578125F, 0.3716667F, 0.5734375F, 0.055F), New System.Drawing.RectangleF(0.3609375F, 0.5466667F, 0.5671875F, 0.04666667F), New System.Drawing.RectangleF(0.3609375F, 0.6333333F, 0.5671875F, 0.04666667F)}))
        ' Its second box ends at X 0.6171875 + 0.309375 = 0.9265625 and Y 0.8983333 + 0.07333333 =
        ' 0.97166663, the lowest box on the parameters-position frame.
        result.Add("parameters.transform_actions", New Entry("parameters-position", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3625F, 0.725F, 0.340625F, 0.065F), New System.Drawing.RectangleF(0.6171875F, 0.8983333F, 0.309375F, 0.07333333F)}))
        ' Shares Y 0.725 and Height 0.065 with the 0.3625 box used by "parameters.move" and
        ' "parameters.transform_actions". That box ends at 0.703125, so this one, starting at 0.7,
        ' overlaps it by 0.003125.
        result.Add("parameters.reset", New Entry("parameters-position", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.7F, 0.725F, 0.1296875F, 0.065F)}))

        ' Palette topics mix the main palette frame with separate menu frames. A menu frame's
        ' rectangles are fractions of the menu image alone.
        result.Add("palette", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00896861F, 0.03976436F, 0.9820628F, 0.9543446F)}))
        ' The left margin of 0.04932735 and the right edge at 0.04932735 + 0.9013453 = 0.95067265
        ' give equal margins on both sides. The band runs from Y 0.3078056 to 0.35640648.
        result.Add("palette.model", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.04932735F, 0.3078056F, 0.9013453F, 0.04860088F)}))
        ' This is the first of five boxes on one row at Y 0.1502209, Height 0.1060383: this one,
        ' rebuild, beams, supports and reports. Their starts step by about 0.1838565 while the
        ' first four are 0.1928251 wide, so each overlaps the next by about 0.0089686, e.g.
        ' 0.22421523 against 0.2152466.
        result.Add("palette.refresh", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03139013F, 0.1502209F, 0.1928251F, 0.1060383F)}))
        ' Menu frames use full-width rows (X 0, Width 1), and neighbouring items may overlap. Here
        ' "palette.refresh_projects" spans Y 0 to 0.5833333 and "palette.refresh_elements" spans
        ' 0.4166667 to 1.0. Both therefore cover the band from 0.4166667 to 0.5833333, a height of
        ' 0.1666667. The same pair of values is reused for the support menu and the beams row
        ' menu.
        result.Add("palette.refresh_projects", New Entry("palette-refresh-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0F, 1F, 0.5833333F)}))
        ' This box ends at 0.4166667 + 0.5833333 = 1.0, the bottom edge of the menu frame. Its Y
        ' or Height cannot grow without passing that edge.
        result.Add("palette.refresh_elements", New Entry("palette-refresh-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.4166667F, 1F, 0.5833333F)}))
        ' Second box of the toolbar row, from X 0.2152466 to 0.4080717.
        result.Add("palette.rebuild", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2152466F, 0.1502209F, 0.1928251F, 0.1060383F)}))
        ' The three rebuild-menu rows are: this one, Y 0 to 0.3043478; "palette.rebuild_pavement",
        ' 0.2173913 to 0.5434783; and "palette.rebuild_delete", 0.6956522 to 1.0. The first two
        ' overlap by 0.0869565. The band of 0.1521739 between the second and third is covered by
        ' no entry on this frame.
        result.Add("palette.rebuild_parameters", New Entry("palette-rebuild-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0F, 1F, 0.3043478F)}))
        ' At 0.326087 this row is taller than the 0.3043478 of its two neighbours, and its bottom
        ' lands at 0.5434783.
        result.Add("palette.rebuild_pavement", New Entry("palette-rebuild-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.2173913F, 1F, 0.326087F)}))
        ' Ends at 0.6956522 + 0.3043478 = 1.0, the bottom edge of the frame.
        result.Add("palette.rebuild_delete", New Entry("palette-rebuild-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.6956522F, 1F, 0.3043478F)}))
        ' Third box of the toolbar row, starting 0.1838565 after the "palette.rebuild" box.
        result.Add("palette.beams", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3991031F, 0.1502209F, 0.1928251F, 0.1060383F)}))
        ' Fourth box of the toolbar row, from X 0.5829597 to 0.7757848. "palette.reports" starts
        ' at 0.7668161, inside this box.
        result.Add("palette.supports", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5829597F, 0.1502209F, 0.1928251F, 0.1060383F)}))
        ' "palette.transition" and "palette.fence" point at frames from other groups, with the
        ' same rectangles as "transition" and "fence" further down. The frame name need not match
        ' the key's prefix, and these pairs must be edited together.
        result.Add("palette.transition", New Entry("transition-basic", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0030303F, 0.03214286F, 0.9939394F, 0.9630952F)}))
        ' Its top Y of 0.03292683 differs from the 0.03214286 of "palette.transition". The two
        ' full-frame boxes are therefore not interchangeable, even though their X and Width match.
        result.Add("palette.fence", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0030303F, 0.03292683F, 0.9939394F, 0.9621951F)}))
        ' Upper row of the support menu frame.
        result.Add("palette.middle_support", New Entry("palette-support-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0F, 1F, 0.5833333F)}))
        ' Lower row, ending exactly at the bottom edge of the frame.
        result.Add("palette.end_support", New Entry("palette-support-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.4166667F, 1F, 0.5833333F)}))
        ' Shares X 0.04484305 and Width 0.9103139 with "palette.properties". This box spans Y
        ' 0.4108984 to 0.6656849.
        result.Add("palette.tree", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.04484305F, 0.4108984F, 0.9103139F, 0.2547865F)}))
        ' Spans Y 0.7334315 to 0.9705449, which leaves a gap of 0.0677466 below the "palette.tree"
        ' box.
        result.Add("palette.properties", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.04484305F, 0.7334315F, 0.9103139F, 0.2371134F)}))
        ' The four later tree-menu rows start at 0.1754386, 0.368421, 0.5614035 and 0.7543859,
        ' each 0.1929824 apart. Inner rows are 0.2631579 tall and end rows 0.245614, so neighbours
        ' overlap by about 0.0701754. For example, this row ends at 0.245614 while the next starts
        ' at 0.1754386.
        result.Add("palette.show", New Entry("palette-tree-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0F, 1F, 0.245614F)}))
        result.Add("palette.select", New Entry("palette-tree-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.1754386F, 1F, 0.2631579F)}))
        result.Add("palette.cross", New Entry("palette-tree-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.368421F, 1F, 0.2631579F)}))
        result.Add("palette.cross_all", New Entry("palette-tree-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.5614035F, 1F, 0.2631579F)}))
        ' Ends at 0.7543859 + 0.245614 = 0.9999999, the bottom edge of the frame to float
        ' precision.
        result.Add("palette.update_model", New Entry("palette-tree-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.7543859F, 1F, 0.245614F)}))
        ' Last box of the toolbar row. It is slightly wider at 0.2017937 and ends at X 0.9686098.
        result.Add("palette.reports", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.7668161F, 0.1502209F, 0.2017937F, 0.1060383F)}))
        ' The five report-menu rows repeat the tree-menu values row for row on a separate frame.
        ' Changing the layout of one menu does not move the other.
        result.Add("palette.report_bearings", New Entry("palette-report-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0F, 1F, 0.245614F)}))
        result.Add("palette.report_cover", New Entry("palette-report-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.1754386F, 1F, 0.2631579F)}))
        result.Add("palette.report_axes", New Entry("palette-report-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.368421F, 1F, 0.2631579F)}))
        result.Add("palette.report_gaps", New Entry("palette-report-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.5614035F, 1F, 0.2631579F)}))
        ' The fifth row ends at the bottom of the frame, like "palette.update_model".
        result.Add("palette.report_dwg", New Entry("palette-report-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.7543859F, 1F, 0.245614F)}))
        ' Same frame and rectangle as "palette.rebuild_delete". Likewise "pavement.reopen" repeats
        ' "palette.rebuild_pavement", and "pavement.appearance" repeats "appearance.tree". Each
        ' copy has to follow its partner.
        result.Add("palette.delete_structure", New Entry("palette-rebuild-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.6956522F, 1F, 0.3043478F)}))
        ' On its own frame, this box spans X 0.3 to 0.6741935 and Y 0.1863636 to 0.5136363. Its Y
        ' and Height match "updates.retry" and "updates.settings", which sit on other frames.
        result.Add("palette.delete_parts", New Entry("palette-delete-parts", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3F, 0.1863636F, 0.3741935F, 0.3272727F)}))

        ' Topics under "beams" switch between several frames. Equal numbers on different frames,
        ' such as the 0.4357143 left edge, refer to different images.
        result.Add("beams", New Entry("beams-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00357143F, 0.03375F, 0.9928572F, 0.96125F)}))
        ' Same box as "beams": X 0.00357143 to 0.99642863, Y 0.03375 to 0.995. Both lines must
        ' change together.
        result.Add("beams.requirements", New Entry("beams-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00357143F, 0.03375F, 0.9928572F, 0.96125F)}))
        ' Four boxes in one column at X 0.1571429, each 0.04125 tall. The first two touch (0.2025
        ' + 0.04125 = 0.24375), and so do the last two (0.36125 + 0.04125 = 0.4025). The 0.07625
        ' gap between the pairs holds the first "beams.surface" box at Y 0.3025.
        result.Add("beams.project", New Entry("beams-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1571429F, 0.2025F, 0.2151786F, 0.04125F), New System.Drawing.RectangleF(0.1571429F, 0.24375F, 0.2151786F, 0.04125F), New System.Drawing.RectangleF(0.1571429F, 0.36125F, 0.2151786F, 0.04125F), New System.Drawing.RectangleF(0.1571429F, 0.4025F, 0.2151786F, 0.04125F)}))
        ' The two lower boxes span X 0.03035714 to 0.37232144, which matches the 0.3723215 right
        ' edge of the column box above. They are stacked at Y 0.4625 and 0.51 with a 0.0025 gap.
        result.Add("beams.surface", New Entry("beams-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1571429F, 0.3025F, 0.2151786F, 0.04125F), New System.Drawing.RectangleF(0.03035714F, 0.4625F, 0.3419643F, 0.045F), New System.Drawing.RectangleF(0.03035714F, 0.51F, 0.3419643F, 0.045F)}))
        ' In the same column as "beams.project", spanning Y 0.60375 to 0.645.
        result.Add("beams.mode", New Entry("beams-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1571429F, 0.60375F, 0.2151786F, 0.04125F)}))
        ' Eight fields in two columns, at X 0.1116071 and 0.2955357, with rows at Y 0.70875,
        ' 0.7675, 0.82625 and 0.86625. The third row ends at 0.82625 + 0.04 = 0.86625, exactly
        ' where the fourth begins, so those boxes touch without a gap.
        result.Add("beams.widths", New Entry("beams-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1116071F, 0.70875F, 0.07678571F, 0.04F), New System.Drawing.RectangleF(0.1116071F, 0.7675F, 0.07678571F, 0.04F), New System.Drawing.RectangleF(0.1116071F, 0.82625F, 0.07678571F, 0.04F), New System.Drawing.RectangleF(0.1116071F, 0.86625F, 0.07678571F, 0.04F), New System.Drawing.RectangleF(0.2955357F, 0.70875F, 0.07678571F, 0.04F), New System.Drawing.RectangleF(0.2955357F, 0.7675F, 0.07678571F, 0.04F), New System.Drawing.RectangleF(0.2955357F, 0.82625F, 0.07678571F, 0.04F), New System.Drawing.RectangleF(0.2955357F, 0.86625F, 0.07678571F, 0.04F)}))
        ' Three boxes on row Y 0.38875 of the beams-rows frame, separated by about 0.0018:
        ' 0.4357143 + 0.1660714 = 0.6017857 against 0.6035714. The last box is slightly wider and
        ' ends at 0.9392857.
        result.Add("beams.offsets", New Entry("beams-rows", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4357143F, 0.38875F, 0.1660714F, 0.04F), New System.Drawing.RectangleF(0.6035714F, 0.38875F, 0.1660714F, 0.04F), New System.Drawing.RectangleF(0.7714286F, 0.38875F, 0.1678571F, 0.04F)}))
        ' On the beams-spans frame, the first two boxes fill row Y 0.38875 from 0.4357143 to
        ' 0.9392858. The third spans X 0.4357143 to 0.9482143 and Y 0.435 to 0.8525.
        result.Add("beams.spans", New Entry("beams-spans", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4357143F, 0.38875F, 0.1901786F, 0.04F), New System.Drawing.RectangleF(0.6276786F, 0.38875F, 0.3116072F, 0.04125F), New System.Drawing.RectangleF(0.4357143F, 0.435F, 0.5125F, 0.4175F)}))
        ' "beams.rows" and "beams.clearance" share this box, which spans Y 0.43375 to 0.8525 and
        ' must change in both lines. The same bottom edge of 0.8525 ends the large boxes of
        ' "beams.spans" and "beams.supports" on their own frames.
        result.Add("beams.rows", New Entry("beams-rows", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4357143F, 0.43375F, 0.5125F, 0.41875F)}))
        result.Add("beams.clearance", New Entry("beams-rows", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4357143F, 0.43375F, 0.5125F, 0.41875F)}))
        ' One entry with two rectangles: the upper row first, then the lower, overlapping between
        ' 0.4166667 and 0.5833333.
        result.Add("beams.row_tools", New Entry("beams-row-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0F, 1F, 0.5833333F), New System.Drawing.RectangleF(0F, 0.4166667F, 1F, 0.5833333F)}))
        ' The first two boxes share a row. The first ends at 0.4357143 + 0.3196429 = 0.7553572,
        ' past the 0.7482143 where the second starts, an overlap of 0.0071429. The third ends at
        ' 0.44875 + 0.40375 = 0.8525.
        result.Add("beams.supports", New Entry("beams-supports", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4357143F, 0.39625F, 0.3196429F, 0.0475F), New System.Drawing.RectangleF(0.7482143F, 0.3975F, 0.2F, 0.045F), New System.Drawing.RectangleF(0.4357143F, 0.44875F, 0.5125F, 0.40375F)}))
        ' The first box ends at 0.4232143 + 0.4392857 = 0.8625, exactly where the second begins,
        ' so the two touch with no gap. The second box is 0.005 taller.
        result.Add("beams.layout", New Entry("beams-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4232143F, 0.25F, 0.4392857F, 0.04125F), New System.Drawing.RectangleF(0.8625F, 0.25F, 0.09821428F, 0.04625F)}))
        result.Add("beams.build", New Entry("beams-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.8178571F, 0.915F, 0.1625F, 0.06F)}))
        ' Near-full box on the beams-monolith frame, from X 0.00444445 to 0.99555555 and Y
        ' 0.04153846 to 0.99384616.
        result.Add("beams.monolith", New Entry("beams-monolith", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00444445F, 0.04153846F, 0.9911111F, 0.9523077F)}))
        ' Near-full box for the group, from X 0.00322581 to 0.99677421 and Y 0.03552632 to
        ' 0.99473682.
        result.Add("monolith", New Entry("monolith-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00322581F, 0.03552632F, 0.9935484F, 0.9592105F)}))
        ' "monolith.types", "monolith.cells" and "monolith.lengths" carry the same box, Y
        ' 0.3710526 to 0.6802631, and must change together.
        result.Add("monolith.types", New Entry("monolith-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02177419F, 0.3710526F, 0.9564516F, 0.3092105F)}))
        result.Add("monolith.cells", New Entry("monolith-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02177419F, 0.3710526F, 0.9564516F, 0.3092105F)}))
        ' Three boxes on one row that meet end to end: 0.02177419 + 0.3798387 = 0.40161289, where
        ' the second starts, and 0.4016129 + 0.3032258 = 0.7048387, where the third starts. The
        ' row ends at 0.9782258, the same right edge as the types box.
        result.Add("monolith.bulk", New Entry("monolith-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02177419F, 0.2578947F, 0.3798387F, 0.05526316F), New System.Drawing.RectangleF(0.4016129F, 0.2578947F, 0.3032258F, 0.05526316F), New System.Drawing.RectangleF(0.7048387F, 0.2578947F, 0.2733871F, 0.05526316F)}))
        result.Add("monolith.lengths", New Entry("monolith-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02177419F, 0.3710526F, 0.9564516F, 0.3092105F)}))
        ' Starts at Y 0.6881579, 0.0078948 below the bottom of the shared types box, and ends at
        ' 0.8697368.
        result.Add("monolith.preview", New Entry("monolith-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02983871F, 0.6881579F, 0.9403226F, 0.1815789F)}))
        ' Spans X 0.8024194 to 0.9620968 and Y 0.9197369 to 0.97763164.
        result.Add("monolith.build", New Entry("monolith-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.8024194F, 0.9197369F, 0.1596774F, 0.05789474F)}))
        ' This rectangle is the same as "palette.rebuild" on the palette-main frame, and
        ' "transition.rebuild" and "fence.rebuild" repeat it again. If the rebuild button moves in
        ' the palette screenshot, all four lines need the same new values.
        result.Add("monolith.rebuild", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2152466F, 0.1502209F, 0.1928251F, 0.1060383F)}))
        ' On the section-view frame, this box spans Y 0.1349096 to 0.9276773. It shares X and
        ' Width with the two "section.escape" bands, which overlap its top and bottom by about
        ' 0.0111 each.
        result.Add("monolith.section", New Entry("section-view", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00358423F, 0.1349096F, 0.9928315F, 0.7927677F)}))

        ' Same frame and rectangle as "palette.transition". Both lines must change together.
        result.Add("transition", New Entry("transition-basic", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0030303F, 0.03214286F, 0.9939394F, 0.9630952F)}))
        ' The first box is a tall block from Y 0.2785714 to 0.7738095, and the other three sit
        ' beneath it at Y 0.7892857. Those three overlap slightly: 0.09015152 against 0.08863636,
        ' and 0.14393939 against 0.1424242.
        result.Add("transition.panels", New Entry("transition-basic", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02954545F, 0.2785714F, 0.2090909F, 0.4952381F), New System.Drawing.RectangleF(0.03106061F, 0.7892857F, 0.05909091F, 0.04642857F), New System.Drawing.RectangleF(0.08863636F, 0.7892857F, 0.05530303F, 0.04642857F), New System.Drawing.RectangleF(0.1424242F, 0.7892857F, 0.05909091F, 0.04642857F)}))
        ' Two columns, at X 0.4060606 (Width 0.2090909) and 0.7416667 (Width 0.2098485). The first
        ' row is 0.03928572 tall and the rows at 0.4785714 and 0.5190476 are 0.03809524 tall. The
        ' right column has no box at 0.4785714.
        result.Add("transition.anchor", New Entry("transition-basic", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4060606F, 0.3166667F, 0.2090909F, 0.03928572F), New System.Drawing.RectangleF(0.7416667F, 0.3166667F, 0.2098485F, 0.03928572F), New System.Drawing.RectangleF(0.4060606F, 0.4785714F, 0.2090909F, 0.03809524F), New System.Drawing.RectangleF(0.4060606F, 0.5190476F, 0.2090909F, 0.03809524F), New System.Drawing.RectangleF(0.7416667F, 0.5190476F, 0.2098485F, 0.03809524F)}))
        ' The six boxes are listed out of reading order: left 0.3571429, left 0.4380952, right
        ' 0.4380952, left 0.397619, right 0.3571429, right 0.397619. TryGet returns them in that
        ' order. Rows step by 0.0404761 with height 0.03809524, a gap of about 0.0024.
        result.Add("transition.plan", New Entry("transition-basic", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4060606F, 0.3571429F, 0.2090909F, 0.03809524F), New System.Drawing.RectangleF(0.4060606F, 0.4380952F, 0.2090909F, 0.03809524F), New System.Drawing.RectangleF(0.7416667F, 0.4380952F, 0.2098485F, 0.03809524F), New System.Drawing.RectangleF(0.4060606F, 0.397619F, 0.2090909F, 0.03809524F), New System.Drawing.RectangleF(0.7416667F, 0.3571429F, 0.2098485F, 0.03809524F), New System.Drawing.RectangleF(0.7416667F, 0.397619F, 0.2098485F, 0.03809524F)}))
        ' On the transition-expanded frame. Both boxes end near X 0.965909, though the second
        ' starts further left at 0.2613636. In Y they run from 0.2738095 to 0.3130952 and from
        ' 0.3238095 to 0.5440476.
        result.Add("transition.profile", New Entry("transition-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3681818F, 0.2738095F, 0.5977273F, 0.03928572F), New System.Drawing.RectangleF(0.2613636F, 0.3238095F, 0.7045454F, 0.2202381F)}))
        ' Rows at 0.6, 0.6357143 and 0.6714286 step by 0.0357143, which is less than the
        ' 0.03809524 height, so each row overlaps the next by 0.0023809. In the left column the
        ' first two boxes are 0.08484849 wide and the third is 0.2090909.
        result.Add("transition.layers", New Entry("transition-basic", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4060606F, 0.6F, 0.08484849F, 0.03809524F), New System.Drawing.RectangleF(0.7416667F, 0.6F, 0.2098485F, 0.03809524F), New System.Drawing.RectangleF(0.4060606F, 0.6357143F, 0.08484849F, 0.03809524F), New System.Drawing.RectangleF(0.7416667F, 0.6357143F, 0.2098485F, 0.03809524F), New System.Drawing.RectangleF(0.4060606F, 0.6714286F, 0.2090909F, 0.03809524F), New System.Drawing.RectangleF(0.7416667F, 0.6714286F, 0.2098485F, 0.03809524F)}))
        ' The two panels are the same size, 0.3598485 by 0.2166667. The first ends at 0.614394,
        ' just past the 0.6128788 where the second starts. The middle entry is a bar from Y
        ' 0.6214285 to 0.6607142 above them.
        result.Add("transition.previews", New Entry("transition-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2545455F, 0.6666667F, 0.3598485F, 0.2166667F), New System.Drawing.RectangleF(0.3030303F, 0.6214285F, 0.580303F, 0.03928572F), New System.Drawing.RectangleF(0.6128788F, 0.6666667F, 0.3598485F, 0.2166667F)}))
        ' Spans X 0.8143939 to 0.9643939, the same X and Width as "fence.build", and Y 0.927381 to
        ' 0.9797619.
        result.Add("transition.build", New Entry("transition-basic", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.8143939F, 0.927381F, 0.15F, 0.05238095F)}))
        result.Add("transition.rebuild", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2152466F, 0.1502209F, 0.1928251F, 0.1060383F)}))
        ' Its two boxes equal the second and third boxes of "transition.previews", in the same
        ' order. A change to either line calls for checking the other.
        result.Add("transition.section", New Entry("transition-expanded", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3030303F, 0.6214285F, 0.580303F, 0.03928572F), New System.Drawing.RectangleF(0.6128788F, 0.6666667F, 0.3598485F, 0.2166667F)}))

        result.Add("fence", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0030303F, 0.03292683F, 0.9939394F, 0.9621951F)}))
        ' The first box spans X 0.02424242 to 0.46742422 and Y 0.1768293 to 0.3109756. The last
        ' two share X 0.1719697 and Width 0.2022727, a column that "fence.binding" and
        ' "fence.range" continue, and they start 0.0463414 apart.
        result.Add("fence.elements", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02424242F, 0.1768293F, 0.4431818F, 0.1341463F), New System.Drawing.RectangleF(0.0280303F, 0.4292683F, 0.1356061F, 0.03780488F), New System.Drawing.RectangleF(0.1719697F, 0.4670732F, 0.2022727F, 0.03902439F), New System.Drawing.RectangleF(0.1719697F, 0.5134146F, 0.2022727F, 0.0402439F)}))
        ' Continues that column, each Y 0.0463415 below the one before (0.5134146 + 0.0463415 =
        ' 0.5597561). With height 0.0402439, each pair is separated by 0.0060976.
        result.Add("fence.binding", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1719697F, 0.5597561F, 0.2022727F, 0.0402439F), New System.Drawing.RectangleF(0.1719697F, 0.6060976F, 0.2022727F, 0.0402439F), New System.Drawing.RectangleF(0.1719697F, 0.652439F, 0.2022727F, 0.0402439F), New System.Drawing.RectangleF(0.1719697F, 0.6987805F, 0.2022727F, 0.0402439F)}))
        ' Carries the column on to 0.8841463. The first two boxes are narrower at 0.1325758, and
        ' "fence.plan_pick" repeats exactly those two.
        result.Add("fence.range", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1719697F, 0.745122F, 0.1325758F, 0.03902439F), New System.Drawing.RectangleF(0.1719697F, 0.7914634F, 0.1325758F, 0.03902439F), New System.Drawing.RectangleF(0.1719697F, 0.8378049F, 0.2022727F, 0.03902439F), New System.Drawing.RectangleF(0.1719697F, 0.8841463F, 0.2022727F, 0.03902439F)}))
        ' On the fence-profile-plan frame, this box spans Y 0.4658537 to 0.6597561, with the same
        ' X and Width as "fence.blocks".
        result.Add("fence.profile", New Entry("fence-profile-plan", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0219697F, 0.4658537F, 0.4477273F, 0.1939024F)}))
        ' Spans Y 0.7085366 to 0.8841464, which leaves a gap of 0.0487805 below "fence.profile".
        result.Add("fence.blocks", New Entry("fence-profile-plan", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0219697F, 0.7085366F, 0.4477273F, 0.1756098F)}))
        ' "fence.detail", "fence.materials" and "fence.appearance" give the same box on
        ' fence-basic-3d: X 0.494697 to 0.9742424, Y 0.2573171 to 0.8365854. All three change
        ' together.
        result.Add("fence.detail", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.494697F, 0.2573171F, 0.4795454F, 0.5792683F)}))
        ' On the fence-railing frame. The second box at Y 0.6634147 starts the 0.0463415 column
        ' that "fence.railing_dimensions" continues.
        result.Add("fence.railing", New Entry("fence-railing", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0280303F, 0.6256098F, 0.1772727F, 0.03780488F), New System.Drawing.RectangleF(0.1719697F, 0.6634147F, 0.2022727F, 0.0402439F)}))
        ' Rows are 0.0463415 apart, following on from 0.6634147 in "fence.railing". The last row
        ' ends at 0.8878049.
        result.Add("fence.railing_dimensions", New Entry("fence-railing", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1719697F, 0.7097561F, 0.2022727F, 0.03902439F), New System.Drawing.RectangleF(0.1719697F, 0.7560976F, 0.2022727F, 0.03902439F), New System.Drawing.RectangleF(0.1719697F, 0.802439F, 0.2022727F, 0.03902439F), New System.Drawing.RectangleF(0.1719697F, 0.8487805F, 0.2022727F, 0.03902439F)}))
        ' Its second box repeats the fourth "fence.railing_dimensions" box, but on the
        ' fence-barrier-options frame.
        result.Add("fence.barrier_options", New Entry("fence-barrier-options", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0280303F, 0.8109756F, 0.08409091F, 0.03780488F), New System.Drawing.RectangleF(0.1719697F, 0.8487805F, 0.2022727F, 0.03902439F)}))
        result.Add("fence.materials", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.494697F, 0.2573171F, 0.4795454F, 0.5792683F)}))
        ' On the fence-section frame. The first box runs from Y 0.2085366 to 0.2487805 and ends
        ' 0.0085366 above the larger second box, which matches "fence.section".
        result.Add("fence.section_preview", New Entry("fence-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.6386364F, 0.2085366F, 0.2022727F, 0.0402439F), New System.Drawing.RectangleF(0.494697F, 0.2573171F, 0.4795454F, 0.5792683F)}))
        ' Six boxes form a column at X 0.1742424, slightly right of the 0.1719697 column on other
        ' fence frames, with rows stepping by about 0.0463415. The last box is only 0.01097561
        ' tall.
        result.Add("fence.gost", New Entry("fence-gost", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1742424F, 0.4353659F, 0.2022727F, 0.0402439F), New System.Drawing.RectangleF(0.1742424F, 0.4817073F, 0.2022727F, 0.0402439F), New System.Drawing.RectangleF(0.1742424F, 0.5280488F, 0.2022727F, 0.0402439F), New System.Drawing.RectangleF(0.1742424F, 0.5743902F, 0.2022727F, 0.03902439F), New System.Drawing.RectangleF(0.1742424F, 0.6207317F, 0.2022727F, 0.03902439F), New System.Drawing.RectangleF(0.1742424F, 0.6670732F, 0.2022727F, 0.03902439F), New System.Drawing.RectangleF(0.0280303F, 0.7365854F, 0.0689394F, 0.01097561F)}))
        ' Repeats the first two "fence.range" boxes, so the two lines change together.
        result.Add("fence.plan_pick", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1719697F, 0.745122F, 0.1325758F, 0.03902439F), New System.Drawing.RectangleF(0.1719697F, 0.7914634F, 0.1325758F, 0.03902439F)}))
        ' Spans Y 0.9256098 to 0.97926834. "rack_constructor.validation" uses the same Y and
        ' Height on another frame.
        result.Add("fence.build", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.8143939F, 0.9256098F, 0.15F, 0.05365854F)}))
        result.Add("fence.rebuild", New Entry("palette-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2152466F, 0.1502209F, 0.1928251F, 0.1060383F)}))
        result.Add("fence.appearance", New Entry("fence-basic-3d", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.494697F, 0.2573171F, 0.4795454F, 0.5792683F)}))
        ' Same box on the fence-section frame. It is also the second box of
        ' "fence.section_preview".
        result.Add("fence.section", New Entry("fence-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.494697F, 0.2573171F, 0.4795454F, 0.5792683F)}))

        ' "middle" and "end" give their group and ".requirements" keys the same rectangle,
        ' 0.00294118, 0.028125, 0.9941176, 0.9677083. Each group still has its own frame.
        result.Add("middle", New Entry("middle-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00294118F, 0.028125F, 0.9941176F, 0.9677083F)}))
        ' The box leaves 0.028125 at the top and 0.0041667 at the bottom, since 0.028125 +
        ' 0.9677083 = 0.9958333.
        result.Add("middle.requirements", New Entry("middle-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00294118F, 0.028125F, 0.9941176F, 0.9677083F)}))
        ' Five boxes of the same size, 0.2360294 by 0.034375. Four fill row Y 0.1739583, their
        ' starts stepping by 0.2389706 so that 0.00294 separates each pair. The third listed box
        ' drops to Y 0.228125 in the first column. The row ends at 0.9764706.
        result.Add("middle.project", New Entry("middle-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02352941F, 0.1739583F, 0.2360294F, 0.034375F), New System.Drawing.RectangleF(0.2625F, 0.1739583F, 0.2360294F, 0.034375F), New System.Drawing.RectangleF(0.02352941F, 0.228125F, 0.2360294F, 0.034375F), New System.Drawing.RectangleF(0.5014706F, 0.1739583F, 0.2360294F, 0.034375F), New System.Drawing.RectangleF(0.7404412F, 0.1739583F, 0.2360294F, 0.034375F)}))
        ' Fills the third and fourth columns of row Y 0.228125. The narrower second box ends at
        ' 0.8955883 and overlaps the small third box by 0.0014706, which ends at 0.97647064, the
        ' right edge of the row.
        result.Add("middle.identity", New Entry("middle-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5014706F, 0.228125F, 0.2360294F, 0.034375F), New System.Drawing.RectangleF(0.7404412F, 0.228125F, 0.1551471F, 0.034375F), New System.Drawing.RectangleF(0.8941177F, 0.228125F, 0.08235294F, 0.03541667F)}))
        ' The first box takes column two of row 0.228125, so this entry, "middle.project" and
        ' "middle.identity" together fill both rows. The two small boxes below meet at 0.5014706 +
        ' 0.08897059 = 0.5904412.
        result.Add("middle.ground", New Entry("middle-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2625F, 0.228125F, 0.2360294F, 0.034375F), New System.Drawing.RectangleF(0.5014706F, 0.259375F, 0.08897059F, 0.03229167F), New System.Drawing.RectangleF(0.5904412F, 0.2572917F, 0.0882353F, 0.03333334F)}))
        ' Spans X 0.01470588 to 0.51764708 and Y 0.3302083 to 0.9125.
        result.Add("middle.tabs", New Entry("middle-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.01470588F, 0.3302083F, 0.5029412F, 0.5822917F)}))
        ' On the middle-rigel frame. The large box spans X 0.025 to 0.5073529 and ends at Y
        ' 0.4114583 + 0.4864583 = 0.8979166.
        result.Add("middle.tlc", New Entry("middle-rigel", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.025F, 0.371875F, 0.1897059F, 0.034375F), New System.Drawing.RectangleF(0.025F, 0.4114583F, 0.4823529F, 0.4864583F)}))
        ' Its large box ends at 0.4135417 + 0.484375 = 0.8979167. The left edge of 0.025, Width of
        ' 0.4823529 and bottom of 0.8979167 recur on the middle-* and end-* frames.
        result.Add("middle.bearings", New Entry("middle-bearings", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1617647F, 0.3770833F, 0.1264706F, 0.03229167F), New System.Drawing.RectangleF(0.025F, 0.371875F, 0.1338235F, 0.04166667F), New System.Drawing.RectangleF(0.025F, 0.4135417F, 0.4823529F, 0.484375F)}))
        ' The boxes are not in vertical order: the fourth, at Y 0.40625, lies above the second, at
        ' Y 0.4322917. The last box ends at 0.4666667 + 0.43125 = 0.8979167.
        result.Add("middle.racks", New Entry("middle-racks", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.025F, 0.371875F, 0.175F, 0.034375F), New System.Drawing.RectangleF(0.025F, 0.4322917F, 0.06029412F, 0.03333334F), New System.Drawing.RectangleF(0.3691176F, 0.40625F, 0.1139706F, 0.03229167F), New System.Drawing.RectangleF(0.025F, 0.40625F, 0.2029412F, 0.03229167F), New System.Drawing.RectangleF(0.025F, 0.4666667F, 0.4823529F, 0.43125F)}))
        ' Compared with "end.piles", every Y here is 0.0270834 higher and the last Height is
        ' 0.0270834 larger, so both end at 0.8979167.
        result.Add("middle.piles", New Entry("middle-piles", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.025F, 0.4583333F, 0.3661765F, 0.03333334F), New System.Drawing.RectangleF(0.025F, 0.5166667F, 0.3661765F, 0.03333334F), New System.Drawing.RectangleF(0.025F, 0.6489583F, 0.4823529F, 0.2489583F)}))
        ' Two columns, at X 0.1757353 and 0.2455882, listed column by column. The first column
        ' ends at 0.24191177, 0.0036764 before the second starts. The right boxes are taller and
        ' start 0.0020833 higher.
        result.Add("middle.pile_slopes", New Entry("middle-piles", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1757353F, 0.5760416F, 0.06617647F, 0.03333334F), New System.Drawing.RectangleF(0.1757353F, 0.6114584F, 0.06617647F, 0.03333334F), New System.Drawing.RectangleF(0.2455882F, 0.5739583F, 0.08235294F, 0.04166667F), New System.Drawing.RectangleF(0.2455882F, 0.609375F, 0.08235294F, 0.04166667F)}))
        ' On its own frame this box spans X 0.5205882 to 0.9852941, with the same Y and Height as
        ' "middle.tabs". It starts 0.0029411 right of that box's edge. "end.preview" repeats these
        ' numbers on the end-preview frame.
        result.Add("middle.preview", New Entry("middle-preview", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5205882F, 0.3302083F, 0.4647059F, 0.5822917F)}))
        ' The first box ends at 0.84852941, 0.0014706 before the second starts. The second ends at
        ' 0.9852941, the same right edge as the preview box.
        result.Add("middle.place", New Entry("middle-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.75F, 0.93125F, 0.09852941F, 0.05F), New System.Drawing.RectangleF(0.85F, 0.93125F, 0.1352941F, 0.05F)}))

        result.Add("end", New Entry("end-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00294118F, 0.028125F, 0.9941176F, 0.9677083F)}))
        result.Add("end.requirements", New Entry("end-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00294118F, 0.028125F, 0.9941176F, 0.9677083F)}))
        ' A single wide box from X 0.01470588 to 0.98529408 and Y 0.128125 to 0.3010417.
        result.Add("end.project", New Entry("end-project", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.01470588F, 0.128125F, 0.9705882F, 0.1729167F)}))
        ' The first box has the size of the second "middle.bearings" box but sits at Y 0.3989583
        ' instead of 0.371875. The large box ends at 0.440625 + 0.4572917 = 0.8979167.
        result.Add("end.cap", New Entry("end-cap", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.025F, 0.3989583F, 0.1338235F, 0.04166667F), New System.Drawing.RectangleF(0.025F, 0.440625F, 0.4823529F, 0.4572917F)}))
        ' The large box, Y 0.4635417 to 0.8979167, is the same as the third "end.grillage" box.
        result.Add("end.wall", New Entry("end-wall", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.025F, 0.3989583F, 0.1897059F, 0.034375F), New System.Drawing.RectangleF(0.025F, 0.4354167F, 0.1235294F, 0.03229167F), New System.Drawing.RectangleF(0.025F, 0.4635417F, 0.4823529F, 0.434375F)}))
        ' "end.wings" and "end.return_wings" hold the same box on two frames: X 0.02058824 to
        ' 0.51176474, Y 0.3927083 to 0.9041666. It is wider and lower than the boxes that use
        ' 0.025 and 0.8979167.
        result.Add("end.wings", New Entry("end-wings", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02058824F, 0.3927083F, 0.4911765F, 0.5114583F)}))
        result.Add("end.return_wings", New Entry("end-return-wings", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02058824F, 0.3927083F, 0.4911765F, 0.5114583F)}))
        ' The first two boxes share row 0.4333333, at X 0.025 and 0.3691176. The last box ends at
        ' 0.5229167 + 0.375 = 0.8979167.
        result.Add("end.racks", New Entry("end-racks", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.025F, 0.4333333F, 0.1132353F, 0.03229167F), New System.Drawing.RectangleF(0.3691176F, 0.4333333F, 0.1139706F, 0.03229167F), New System.Drawing.RectangleF(0.025F, 0.4614583F, 0.2088235F, 0.03229167F), New System.Drawing.RectangleF(0.025F, 0.5229167F, 0.4823529F, 0.375F)}))
        ' The second box spans X 0.1808823 to 0.4014705 on row 0.4333333.
        result.Add("end.grillage", New Entry("end-grillage", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.025F, 0.4333333F, 0.1235294F, 0.03229167F), New System.Drawing.RectangleF(0.1808823F, 0.4333333F, 0.2205882F, 0.03229167F), New System.Drawing.RectangleF(0.025F, 0.4635417F, 0.4823529F, 0.434375F)}))
        ' The last box ends at 0.6760417 + 0.221875 = 0.8979167.
        result.Add("end.piles", New Entry("end-piles", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.025F, 0.4854167F, 0.3661765F, 0.03333334F), New System.Drawing.RectangleF(0.025F, 0.54375F, 0.3661765F, 0.03333334F), New System.Drawing.RectangleF(0.025F, 0.6760417F, 0.4823529F, 0.221875F)}))
        ' Same numbers as "middle.preview", on the end-preview frame.
        result.Add("end.preview", New Entry("end-preview", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5205882F, 0.3302083F, 0.4647059F, 0.5822917F)}))
        ' Same values as "beams" and "beams.requirements", on the end-cones-lengths frame.
        result.Add("end.cones", New Entry("end-cones-lengths", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00357143F, 0.03375F, 0.9928572F, 0.96125F)}))
        ' The three cone keys use three frames but the same X range, 0.03035714 to 0.95535714.
        ' Here Y runs from 0.4875 to 0.6475.
        result.Add("end.cone_lengths", New Entry("end-cones-lengths", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03035714F, 0.4875F, 0.925F, 0.16F)}))
        ' Same top as "end.cone_lengths" but taller, ending at 0.685.
        result.Add("end.cone_shape", New Entry("end-cones-shape", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03035714F, 0.4875F, 0.925F, 0.1975F)}))
        ' Spans Y 0.6 to 0.835.
        result.Add("end.cone_levels", New Entry("end-cones-levels", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03035714F, 0.6F, 0.925F, 0.235F)}))

        ' Unlike most groups, "pavement.requirements" lists two field rectangles instead of the
        ' near-full-frame box that "pavement" uses.
        result.Add("pavement", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00408163F, 0.0375F, 0.9918367F, 0.9569445F)}))
        ' The first box ends at 0.1581633 + 0.3132653 = 0.4714286, the left edge of the
        ' "pavement.offsets" column. The second spans 0.5816327 to 0.9642858.
        result.Add("pavement.requirements", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1581633F, 0.2055556F, 0.3132653F, 0.04583333F), New System.Drawing.RectangleF(0.5816327F, 0.2055556F, 0.3826531F, 0.04583333F)}))
        ' The middle box spans X 0.155102 to 0.6642856 and Y 0.3680556 to 0.4069445. The third
        ' opens the right column at 0.7612245, which "pavement.support" continues.
        result.Add("pavement.zones", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1530612F, 0.3166667F, 0.2132653F, 0.04583333F), New System.Drawing.RectangleF(0.155102F, 0.3680556F, 0.5091836F, 0.03888889F), New System.Drawing.RectangleF(0.7612245F, 0.3166667F, 0.2030612F, 0.04583333F)}))
        ' Left-column rows at 0.4166667 and 0.4666667, 0.05 apart.
        result.Add("pavement.boundaries", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1530612F, 0.4166667F, 0.2132653F, 0.04583333F), New System.Drawing.RectangleF(0.1530612F, 0.4666667F, 0.2132653F, 0.04583333F)}))
        ' Right-column rows at 0.3666667 and 0.4166667. The second shares its row with the first
        ' "pavement.boundaries" box.
        result.Add("pavement.support", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.7612245F, 0.3666667F, 0.2030612F, 0.04583333F), New System.Drawing.RectangleF(0.7612245F, 0.4166667F, 0.2030612F, 0.04583333F)}))
        ' Three boxes use the middle column at 0.4714286 (right edge 0.6663266) and one uses the
        ' left column at 0.1530612. Its rows, from 0.4152778 to 0.5152778, sit 0.0013889 above the
        ' boundary rows at 0.4166667 and 0.4666667.
        result.Add("pavement.offsets", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4714286F, 0.4152778F, 0.194898F, 0.04444445F), New System.Drawing.RectangleF(0.4714286F, 0.4652778F, 0.194898F, 0.04444445F), New System.Drawing.RectangleF(0.1530612F, 0.5152778F, 0.2132653F, 0.04444445F), New System.Drawing.RectangleF(0.4714286F, 0.5152778F, 0.194898F, 0.04444445F)}))
        ' Row 0.5666667 in both columns, 0.0513889 below the last offsets row.
        result.Add("pavement.leveling_limits", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1530612F, 0.5666667F, 0.2132653F, 0.04444445F), New System.Drawing.RectangleF(0.4714286F, 0.5666667F, 0.194898F, 0.04444445F)}))
        ' Spans X 0.03469388 to 0.96530618 and Y 0.6986111 to 0.8652778.
        result.Add("pavement.rows", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03469388F, 0.6986111F, 0.9306123F, 0.1666667F)}))
        ' "pavement.layers" and "pavement.leveling" share this box on pavement-layers, from Y
        ' 0.693 to 0.908, so both change together.
        result.Add("pavement.layers", New Entry("pavement-layers", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02857143F, 0.693F, 0.9428571F, 0.215F)}))
        result.Add("pavement.leveling", New Entry("pavement-layers", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02857143F, 0.693F, 0.9428571F, 0.215F)}))
        ' The first box meets the second at 0.5616071. The second ends at 0.64017853, 0.0017858
        ' before the third. The first box ends at Y 0.689, just above the 0.693 top of the layers
        ' box.
        result.Add("pavement.library", New Entry("pavement-layers", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4205357F, 0.656F, 0.1410714F, 0.033F), New System.Drawing.RectangleF(0.5616071F, 0.655F, 0.07857143F, 0.039F), New System.Drawing.RectangleF(0.6419643F, 0.655F, 0.07410714F, 0.039F)}))
        ' Spans X 0.75 to 0.9520408 and Y 0.9152778 to 0.9763889. "slab.build" shares its X and
        ' Width.
        result.Add("pavement.build", New Entry("pavement-zones", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.75F, 0.9152778F, 0.2020408F, 0.06111111F)}))
        result.Add("pavement.reopen", New Entry("palette-rebuild-menu", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0F, 0.2173913F, 1F, 0.326087F)}))
        result.Add("pavement.appearance", New Entry("pavement-appearance", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03503788F, 0.1599444F, 0.3967803F, 0.7121001F)}))

        ' "slab.levels" and "slab.minimum" carry identical rectangles, as do "slab.manage" and
        ' "slab.references". Each pair must change together.
        result.Add("slab", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00408163F, 0.04153846F, 0.9918367F, 0.9523077F)}))
        ' Spans X 0.1918367 to 0.7673469 and Y 0.3307692 to 0.3815384.
        result.Add("slab.manage", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1918367F, 0.3307692F, 0.5755102F, 0.05076923F)}))
        ' Two columns, the left near 0.2244898 and the right at 0.6826531, all 0.2765306 wide
        ' except the first. The first is narrower (0.272449) and shorter, and starts at X
        ' 0.2265306 and Y 0.4353846 rather than 0.4323077.
        result.Add("slab.zone", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2265306F, 0.4353846F, 0.272449F, 0.04307692F), New System.Drawing.RectangleF(0.6826531F, 0.4323077F, 0.2765306F, 0.05076923F), New System.Drawing.RectangleF(0.2244898F, 0.4907692F, 0.2765306F, 0.05076923F), New System.Drawing.RectangleF(0.6826531F, 0.4907692F, 0.2765306F, 0.05076923F)}))
        ' Rows are 0.0584615 apart, following on from the 0.4907692 zone row (0.4907692 +
        ' 0.0584616 = 0.5492308). The columns end at 0.5010204 and 0.9591837.
        result.Add("slab.bounds", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2244898F, 0.5492308F, 0.2765306F, 0.04923077F), New System.Drawing.RectangleF(0.6826531F, 0.5492308F, 0.2765306F, 0.04923077F), New System.Drawing.RectangleF(0.2244898F, 0.6076923F, 0.2765306F, 0.04923077F), New System.Drawing.RectangleF(0.6826531F, 0.6076923F, 0.2765306F, 0.04923077F)}))
        ' Row 0.6661538, another 0.0584615 step below the last bounds row.
        result.Add("slab.levels", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2244898F, 0.6661538F, 0.2765306F, 0.04923077F), New System.Drawing.RectangleF(0.6826531F, 0.6661538F, 0.2765306F, 0.04923077F)}))
        result.Add("slab.minimum", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2244898F, 0.6661538F, 0.2765306F, 0.04923077F), New System.Drawing.RectangleF(0.6826531F, 0.6661538F, 0.2765306F, 0.04923077F)}))
        ' Three boxes meet end to end on row 0.7892308: 0.04489796 + 0.1622449 = 0.2071429, and
        ' 0.2071429 + 0.1428571 = 0.35, where the next begins. The row ends at 0.477551.
        result.Add("slab.skew", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.04489796F, 0.7892308F, 0.1622449F, 0.06F), New System.Drawing.RectangleF(0.2071429F, 0.7892308F, 0.1428571F, 0.06F), New System.Drawing.RectangleF(0.35F, 0.7892308F, 0.127551F, 0.06F)}))
        ' Same X and Width as "pavement.build", with Y from 0.9061539 to 0.973846.
        result.Add("slab.build", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.75F, 0.9061539F, 0.2020408F, 0.06769231F)}))
        result.Add("slab.references", New Entry("slab-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1918367F, 0.3307692F, 0.5755102F, 0.05076923F)}))

        ' "section.escape" and "section.refresh" below share both rectangles on the section-view
        ' frame.
        result.Add("section", New Entry("section-create", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00930233F, 0.0927835F, 0.9813954F, 0.8934708F)}))
        ' Same box as "section", from X 0.00930233 to 0.99069773 and Y 0.0927835 to 0.9862543. The
        ' two lines change together.
        result.Add("section.requirements", New Entry("section-create", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00930233F, 0.0927835F, 0.9813954F, 0.8934708F)}))
        ' The first box spans X 0.4534884 to 0.9604651. The second, from 0.4488372 to 0.9651162,
        ' starts a stack of rows stepping by 0.1065292 that width, binding and mouse continue.
        result.Add("section.position", New Entry("section-create", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4534884F, 0.137457F, 0.5069767F, 0.09621993F), New System.Drawing.RectangleF(0.4488372F, 0.2371134F, 0.516279F, 0.1099656F)}))
        ' Starts at 0.3436426, 0.0034364 before the row above ends at 0.347079, so the two
        ' overlap.
        result.Add("section.width", New Entry("section-create", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4488372F, 0.3436426F, 0.516279F, 0.1099656F)}))
        ' Spans Y 0.4501718 to 0.5635739 and overlaps "section.width" by 0.0034364.
        result.Add("section.binding", New Entry("section-create", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4488372F, 0.4501718F, 0.516279F, 0.1134021F)}))
        ' A Height of 0.1134021 from 0.556701 gives a bottom of 0.6701031. This box overlaps
        ' "section.binding" by 0.0068729.
        result.Add("section.mouse", New Entry("section-create", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4488372F, 0.556701F, 0.516279F, 0.1134021F)}))
        ' Spans X 0.6674418 to 0.9581395 and Y 0.6735395 to 0.8075601, just below "section.mouse".
        result.Add("section.create", New Entry("section-create", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.6674418F, 0.6735395F, 0.2906977F, 0.1340206F)}))
        ' Six boxes on row 0.04450626. The first three are 0.054242 tall and the last three
        ' 0.05146036. Each starts about 0.0009 before the previous one ends, e.g. 0.08870968
        ' against 0.08781362, and the row ends at 0.45071685.
        result.Add("section.tools", New Entry("section-view", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.01075269F, 0.04450626F, 0.07795699F, 0.054242F), New System.Drawing.RectangleF(0.08781362F, 0.04450626F, 0.1012545F, 0.054242F), New System.Drawing.RectangleF(0.188172F, 0.04450626F, 0.07437276F, 0.054242F), New System.Drawing.RectangleF(0.2616487F, 0.04450626F, 0.04659498F, 0.05146036F), New System.Drawing.RectangleF(0.3073477F, 0.04450626F, 0.05286738F, 0.05146036F), New System.Drawing.RectangleF(0.359319F, 0.04450626F, 0.09139785F, 0.05146036F)}))
        ' Both bands span X 0.00358423 to 0.99641573. The first covers Y 0.09596662 to 0.14603616
        ' and the second 0.9165508 to 0.99443676.
        result.Add("section.escape", New Entry("section-view", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00358423F, 0.09596662F, 0.9928315F, 0.05006954F), New System.Drawing.RectangleF(0.00358423F, 0.9165508F, 0.9928315F, 0.07788596F)}))
        ' Eight rows from X 0.5639535 to 0.9205426, stepping by about 0.0647773. The second row is
        ' 0.06680162 tall and overlaps the third by 0.0020243. The last row ends at 0.7894736,
        ' where the first "section.style_apply" box starts.
        result.Add("section.style", New Entry("section-style", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5639535F, 0.271255F, 0.3565891F, 0.06477733F), New System.Drawing.RectangleF(0.5639535F, 0.3360324F, 0.3565891F, 0.06680162F), New System.Drawing.RectangleF(0.5639535F, 0.4008097F, 0.3565891F, 0.06477733F), New System.Drawing.RectangleF(0.5639535F, 0.465587F, 0.3565891F, 0.06477733F), New System.Drawing.RectangleF(0.5639535F, 0.5303644F, 0.3565891F, 0.06477733F), New System.Drawing.RectangleF(0.5639535F, 0.5951417F, 0.3565891F, 0.06477733F), New System.Drawing.RectangleF(0.5639535F, 0.659919F, 0.3565891F, 0.06477733F), New System.Drawing.RectangleF(0.5639535F, 0.7246963F, 0.3565891F, 0.06477733F)}))
        ' The first box spans X 0.07945736 to 0.92054266. The other two are listed right before
        ' left. The left one ends at 0.7577519 and so overlaps the right one, which starts at
        ' 0.753876.
        result.Add("section.style_apply", New Entry("section-style", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.07945736F, 0.7894737F, 0.8410853F, 0.07287449F), New System.Drawing.RectangleF(0.753876F, 0.8643725F, 0.1608527F, 0.07489879F), New System.Drawing.RectangleF(0.5968992F, 0.8643725F, 0.1608527F, 0.07489879F)}))
        ' Same Y, Height and Width as the third "section.tools" box, placed at X 0.5232975 and
        ' ending at 0.59702526.
        result.Add("section.dwg", New Entry("section-view", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5232975F, 0.04450626F, 0.07437276F, 0.054242F)}))
        result.Add("section.refresh", New Entry("section-view", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00358423F, 0.09596662F, 0.9928315F, 0.05006954F), New System.Drawing.RectangleF(0.00358423F, 0.9165508F, 0.9928315F, 0.07788596F)}))

        ' In "constructor.files" the second button starts at 0.6042253, just before the first ends
        ' at 0.5338028 + 0.07183099 = 0.6056338. Neighbouring boxes may overlap slightly.
        result.Add("constructor", New Entry("constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0028169F, 0.03F, 0.9943662F, 0.9655555F)}))
        ' The third box ends at 0.6746479 + 0.0943662 = 0.7690141, 0.0014084 past where the first
        ' "constructor.history" box starts.
        result.Add("constructor.files", New Entry("constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5338028F, 0.8822222F, 0.07183099F, 0.04888889F), New System.Drawing.RectangleF(0.6042253F, 0.8822222F, 0.07183099F, 0.04888889F), New System.Drawing.RectangleF(0.6746479F, 0.8822222F, 0.0943662F, 0.04888889F)}))
        ' The first box ends at 0.83943669 and overlaps the second by 0.0014085. The second ends
        ' at 0.90985919.
        result.Add("constructor.history", New Entry("constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.7676057F, 0.8822222F, 0.07183099F, 0.04888889F), New System.Drawing.RectangleF(0.8380282F, 0.8822222F, 0.07183099F, 0.04888889F)}))
        ' A column from X 0.1352113 to 0.2795775. These rows and those of "constructor.length"
        ' step by 0.0377778 with Height 0.03111111, leaving 0.0066667 between them.
        result.Add("constructor.identity", New Entry("constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1352113F, 0.2011111F, 0.1443662F, 0.03111111F), New System.Drawing.RectangleF(0.1352113F, 0.2388889F, 0.1443662F, 0.03111111F)}))
        ' Continues the column at 0.2766667, 0.3144445 and 0.3522222.
        result.Add("constructor.length", New Entry("constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1352113F, 0.2766667F, 0.1443662F, 0.03111111F), New System.Drawing.RectangleF(0.1352113F, 0.3144445F, 0.1443662F, 0.03111111F), New System.Drawing.RectangleF(0.1352113F, 0.3522222F, 0.1443662F, 0.03111111F)}))
        ' The first box is slightly larger, with X 0.1338028 and Width 0.1471831. The next three
        ' step by 0.0377778. The last, wide box spans X 0.02887324 to 0.28098594 and Y 0.5377778
        ' to 0.5844445.
        result.Add("constructor.presets", New Entry("constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1338028F, 0.3877778F, 0.1471831F, 0.03666667F), New System.Drawing.RectangleF(0.1352113F, 0.4277778F, 0.1443662F, 0.03111111F), New System.Drawing.RectangleF(0.1352113F, 0.4655555F, 0.1443662F, 0.03111111F), New System.Drawing.RectangleF(0.1352113F, 0.5033333F, 0.1443662F, 0.03111111F), New System.Drawing.RectangleF(0.02887324F, 0.5377778F, 0.2521127F, 0.04666667F)}))
        ' The first box, X 0.03028169 to 0.27957749 and Y 0.2 to 0.7188889, is followed by five
        ' smaller boxes below it.
        result.Add("constructor.stations", New Entry("constructor-stations", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03028169F, 0.2F, 0.2492958F, 0.5188889F), New System.Drawing.RectangleF(0.03028169F, 0.7222222F, 0.07323944F, 0.03111111F), New System.Drawing.RectangleF(0.03098592F, 0.7555556F, 0.0584507F, 0.04333333F), New System.Drawing.RectangleF(0.08802817F, 0.7555556F, 0.06760564F, 0.04333333F), New System.Drawing.RectangleF(0.03098592F, 0.7933334F, 0.06267606F, 0.04333333F), New System.Drawing.RectangleF(0.09225352F, 0.7933334F, 0.0584507F, 0.04333333F)}))
        ' Exactly the first two "constructor.stations" boxes, so the lines change together.
        result.Add("constructor.end_stations", New Entry("constructor-stations", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03028169F, 0.2F, 0.2492958F, 0.5188889F), New System.Drawing.RectangleF(0.03028169F, 0.7222222F, 0.07323944F, 0.03111111F)}))
        ' The first box spans Y 0.2 to 0.2844444. The two boxes below overlap by 0.0014085, since
        ' 0.03098592 + 0.06830986 = 0.09929578 against 0.09788732.
        result.Add("constructor.rings", New Entry("constructor-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03028169F, 0.2F, 0.2492958F, 0.08444444F), New System.Drawing.RectangleF(0.03098592F, 0.3011111F, 0.06830986F, 0.04333333F), New System.Drawing.RectangleF(0.09788732F, 0.3011111F, 0.06830986F, 0.04333333F)}))
        ' The first box ends at 0.3355556 + 0.3866667 = 0.7222223, and the two boxes below start
        ' at 0.7233334.
        result.Add("constructor.vertices", New Entry("constructor-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02887324F, 0.3355556F, 0.2521127F, 0.3866667F), New System.Drawing.RectangleF(0.03098592F, 0.7233334F, 0.06408451F, 0.04333333F), New System.Drawing.RectangleF(0.09366197F, 0.7233334F, 0.06408451F, 0.04333333F)}))
        ' Two boxes, at X 0.08169014 and 0.2232394. The second is slightly taller and starts
        ' 0.0022222 higher.
        result.Add("constructor.fillet", New Entry("constructor-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.08169014F, 0.76F, 0.1394366F, 0.03111111F), New System.Drawing.RectangleF(0.2232394F, 0.7577778F, 0.05985916F, 0.04333333F)}))
        ' The first box shares Y 0.7233334 with the "constructor.vertices" boxes. The second of
        ' those ends at 0.15774648, which overlaps this one from 0.156338.
        result.Add("constructor.transform", New Entry("constructor-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.156338F, 0.7233334F, 0.06197183F, 0.04333333F), New System.Drawing.RectangleF(0.1556338F, 0.8011111F, 0.07323944F, 0.03111111F)}))
        ' The large box spans X 0.306338 to 0.9753521 and Y 0.2066667 to 0.4844445. The small box
        ' starts above it at 0.17 and reaches 0.2133333, overlapping its top.
        result.Add("constructor.preview2d", New Entry("constructor-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.306338F, 0.2066667F, 0.6690141F, 0.2777778F), New System.Drawing.RectangleF(0.3739437F, 0.17F, 0.0584507F, 0.04333333F)}))
        ' On the constructor-preview frame, with the same X and Width as the large
        ' "constructor.preview2d" box, and Y from 0.5488889 to 0.8277778.
        result.Add("constructor.preview3d", New Entry("constructor-preview", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.306338F, 0.5488889F, 0.6690141F, 0.2788889F), New System.Drawing.RectangleF(0.3626761F, 0.5122222F, 0.0584507F, 0.04333333F), New System.Drawing.RectangleF(0.4246479F, 0.5177778F, 0.05140845F, 0.03444444F)}))
        ' Combines the first "constructor.rings" box, the first "constructor.vertices" box and a
        ' bar from X 0.01549296 to 0.53521126, Y 0.9 to 0.9333333. The repeated boxes must follow
        ' their partners.
        result.Add("constructor.limits", New Entry("constructor-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03028169F, 0.2F, 0.2492958F, 0.08444444F), New System.Drawing.RectangleF(0.02887324F, 0.3355556F, 0.2521127F, 0.3866667F), New System.Drawing.RectangleF(0.01549296F, 0.9F, 0.5197183F, 0.03333334F)}))
        result.Add("constructor.validity", New Entry("constructor-section", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02887324F, 0.3355556F, 0.2521127F, 0.3866667F), New System.Drawing.RectangleF(0.01549296F, 0.9F, 0.5197183F, 0.03333334F)}))
        ' Both "constructor.identity" boxes, plus a bar the size of the one in
        ' "constructor.limits", at Y 0.8755556 on constructor-main.
        result.Add("constructor.persistence", New Entry("constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1352113F, 0.2011111F, 0.1443662F, 0.03111111F), New System.Drawing.RectangleF(0.1352113F, 0.2388889F, 0.1443662F, 0.03111111F), New System.Drawing.RectangleF(0.01549296F, 0.8755556F, 0.5197183F, 0.03333334F)}))

        ' The group key covers nearly the whole frame, as in the other groups. The keys after it
        ' mark single fields or blocks.
        result.Add("rack_constructor", New Entry("rack-constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00338983F, 0.03292683F, 0.9932203F, 0.9621951F)}))
        ' Six boxes from X 0.1474576 to 0.3008474, in rows stepping by 0.0512195 from 0.2036585.
        ' The seventh, wide box starts one step further down at 0.5109756 and has the same right
        ' edge.
        result.Add("rack_constructor.presets", New Entry("rack-constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1474576F, 0.2036585F, 0.1533898F, 0.0402439F), New System.Drawing.RectangleF(0.1474576F, 0.254878F, 0.1533898F, 0.03902439F), New System.Drawing.RectangleF(0.1474576F, 0.3060976F, 0.1533898F, 0.03902439F), New System.Drawing.RectangleF(0.1474576F, 0.3573171F, 0.1533898F, 0.03902439F), New System.Drawing.RectangleF(0.1474576F, 0.4085366F, 0.1533898F, 0.03902439F), New System.Drawing.RectangleF(0.1474576F, 0.4597561F, 0.1533898F, 0.03902439F), New System.Drawing.RectangleF(0.00847458F, 0.5109756F, 0.2923729F, 0.05121951F)}))
        ' The two boxes at X 0.1474576 are listed first. The two left boxes at Y 0.6170732 lie
        ' between them vertically, meet at 0.1042373 and end at 0.2025424.
        result.Add("rack_constructor.levels", New Entry("rack-constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1474576F, 0.5646341F, 0.1533898F, 0.03902439F), New System.Drawing.RectangleF(0.1474576F, 0.6719512F, 0.1533898F, 0.0402439F), New System.Drawing.RectangleF(0.0059322F, 0.6170732F, 0.09830508F, 0.05121951F), New System.Drawing.RectangleF(0.1042373F, 0.6170732F, 0.09830508F, 0.05121951F)}))
        ' Spans Y 0.7231708 to 0.9914635, so it reaches 0.0012196 below the 0.9902439 top of the
        ' "rack_constructor.library" boxes.
        result.Add("rack_constructor.vertices", New Entry("rack-constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00847458F, 0.7231708F, 0.2923729F, 0.2682927F)}))
        ' The large box spans X 0.3177966 to 0.990678 and Y 0.2317073 to 0.9036585. The two small
        ' boxes above meet at 0.4076271 and reach down to 0.2390244, overlapping its top.
        result.Add("rack_constructor.preview", New Entry("rack-constructor-preview", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3177966F, 0.2317073F, 0.6728814F, 0.6719512F), New System.Drawing.RectangleF(0.3228814F, 0.1878049F, 0.08474576F, 0.05121951F), New System.Drawing.RectangleF(0.4076271F, 0.1878049F, 0.111017F, 0.05121951F)}))
        ' Both rectangles end exactly at the bottom of the frame: 0.9902439 + 0.0097561 = 1.0.
        ' Raising Y or Height here would push the relative rectangle past the frame's bottom edge.
        result.Add("rack_constructor.library", New Entry("rack-constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0059322F, 0.9902439F, 0.1118644F, 0.0097561F), New System.Drawing.RectangleF(0.1177966F, 0.9902439F, 0.1186441F, 0.0097561F)}))
        ' The first box repeats "rack_constructor.vertices", so both lines change together. The
        ' second spans X 0.7923729 to 0.9601695.
        result.Add("rack_constructor.validation", New Entry("rack-constructor-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00847458F, 0.7231708F, 0.2923729F, 0.2682927F), New System.Drawing.RectangleF(0.7923729F, 0.9256098F, 0.1677966F, 0.05365854F)}))

        ' "appearance.tree" and "appearance.rebuild" share one rectangle. "pavement.appearance"
        ' also repeats it, though on a different frame name.
        result.Add("appearance", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00378788F, 0.03755216F, 0.9924242F, 0.9568846F)}))
        ' Spans X 0.03503788 to 0.43181818 and Y 0.1599444 to 0.8720445.
        result.Add("appearance.tree", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03503788F, 0.1599444F, 0.3967803F, 0.7121001F)}))
        ' Three columns: boxes at 0.4772727 of varying width, a column 0.2121212 wide at
        ' 0.6335227, and a single box at 0.8494318 in the first row. Rows step by 0.054242. Each
        ' box at 0.6335227 starts 0.0041725 above its row partner.
        result.Add("appearance.plan_color", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4772727F, 0.1738526F, 0.1107955F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.1696801F, 0.2121212F, 0.04589708F), New System.Drawing.RectangleF(0.8494318F, 0.1696801F, 0.07859848F, 0.05146036F), New System.Drawing.RectangleF(0.4772727F, 0.2280946F, 0.05871212F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.2239221F, 0.2121212F, 0.04589708F), New System.Drawing.RectangleF(0.4772727F, 0.2823366F, 0.08901515F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.2781641F, 0.2121212F, 0.04589708F)}))
        ' Continues the same rows, for example 0.3365786 = 0.2823366 + 0.054242.
        result.Add("appearance.lines", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4772727F, 0.3365786F, 0.1486742F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.3324061F, 0.2121212F, 0.04450626F), New System.Drawing.RectangleF(0.4772727F, 0.3908206F, 0.1193182F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.3866481F, 0.2121212F, 0.04589708F), New System.Drawing.RectangleF(0.4772727F, 0.4450626F, 0.1429924F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.4408901F, 0.2121212F, 0.04450626F)}))
        ' Row 0.4993046. The right box is narrower at 0.1070076 and taller at 0.05146036.
        result.Add("appearance.body", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4772727F, 0.4993046F, 0.1051136F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.4951321F, 0.1070076F, 0.05146036F)}))
        ' Four more rows, from 0.5535466 to 0.7162726, each 0.054242 apart. The last right box
        ' ends at 0.75660636.
        result.Add("appearance.fill", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4772727F, 0.5535466F, 0.1060606F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.5493741F, 0.1070076F, 0.05146036F), New System.Drawing.RectangleF(0.4772727F, 0.6077886F, 0.09280303F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.6036161F, 0.2121212F, 0.04589708F), New System.Drawing.RectangleF(0.4772727F, 0.6620306F, 0.1467803F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.6578581F, 0.2121212F, 0.04450626F), New System.Drawing.RectangleF(0.4772727F, 0.7162726F, 0.1212121F, 0.04311544F), New System.Drawing.RectangleF(0.6335227F, 0.7121001F, 0.2121212F, 0.04450626F)}))
        ' Spans X 0.625 to 0.7367424 and Y 0.9095967 to 0.96105706. The first "appearance.apply"
        ' box starts 0.0018939 before this one ends.
        result.Add("appearance.reference", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.625F, 0.9095967F, 0.1117424F, 0.05146036F)}))
        ' Three boxes on the same row, each overlapping the next by about 0.0019: 0.7348485 +
        ' 0.08522727 = 0.82007577 against 0.8181818. The last ends at 0.97348488.
        result.Add("appearance.apply", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.7348485F, 0.9095967F, 0.08522727F, 0.05146036F), New System.Drawing.RectangleF(0.8181818F, 0.9095967F, 0.07859848F, 0.05146036F), New System.Drawing.RectangleF(0.8948864F, 0.9095967F, 0.07859848F, 0.05146036F)}))
        result.Add("appearance.rebuild", New Entry("appearance-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03503788F, 0.1599444F, 0.3967803F, 0.7121001F)}))

        ' "updates.retry" and "updates.settings" use the same rectangle on two different frames.
        result.Add("updates", New Entry("updates-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.00600601F, 0.0575693F, 0.987988F, 0.9339019F)}))
        ' Four boxes on updates-main share Y 0.8379531 and Height 0.1044776 and meet end to end.
        ' This one ends at 0.3963964, where "updates.download" starts.
        result.Add("updates.check", New Entry("updates-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.2312312F, 0.8379531F, 0.1651652F, 0.1044776F)}))
        result.Add("updates.download", New Entry("updates-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3963964F, 0.8379531F, 0.1546547F, 0.1044776F)}))
        ' Ends at 0.8183184, within 0.0000001 of where "updates.close" starts. "updates.download"
        ' before it ends at 0.5510511, where this box starts.
        result.Add("updates.run", New Entry("updates-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.5510511F, 0.8379531F, 0.2672673F, 0.1044776F)}))
        ' Spans X 0.4290323 to 0.5451613 and Y 0.1863636 to 0.5136363 on the updates-retry frame.
        result.Add("updates.retry", New Entry("updates-retry", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4290323F, 0.1863636F, 0.116129F, 0.3272727F)}))
        result.Add("updates.close", New Entry("updates-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.8183183F, 0.8379531F, 0.1411411F, 0.1044776F)}))
        ' Spans X 0.03603604 to 0.54654654 and Y 0.7569296 to 0.8230277, which leaves 0.0149254
        ' above the row of boxes.
        result.Add("updates.automatic", New Entry("updates-main", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.03603604F, 0.7569296F, 0.5105105F, 0.06609808F)}))
        result.Add("updates.settings", New Entry("updates-settings", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.4290323F, 0.1863636F, 0.116129F, 0.3272727F)}))
        ' Two wide boxes from X 0.07861635 to 0.92138365, at Y 0.3933162 and 0.5604113. They are
        ' followed by two boxes listed right before left, which meet at 0.5518868 + 0.1965409 =
        ' 0.7484277.
        result.Add("updates.license", New Entry("updates-license", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.07861635F, 0.3933162F, 0.8427673F, 0.07197943F), New System.Drawing.RectangleF(0.07861635F, 0.5604113F, 0.8427673F, 0.07197943F), New System.Drawing.RectangleF(0.7484277F, 0.8020566F, 0.2075472F, 0.1311054F), New System.Drawing.RectangleF(0.5518868F, 0.8020566F, 0.1965409F, 0.1311054F)}))

        ' "drawing_lab.open" is added before its group key "drawing_lab". Lookup order does not
        ' depend on the order of Add calls, so grouping lines differently changes nothing at run
        ' time.
        result.Add("drawing_lab.open", New Entry("drawing-lab-source", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02676056F, 0.1944444F, 0.3098592F, 0.03666667F), New System.Drawing.RectangleF(0.02676056F, 0.2655556F, 0.3098592F, 0.03666667F), New System.Drawing.RectangleF(0.02676056F, 0.3366667F, 0.3098592F, 0.03666667F), New System.Drawing.RectangleF(0.02746479F, 0.3755555F, 0.3084507F, 0.4766667F), New System.Drawing.RectangleF(0.02676056F, 0.8588889F, 0.1183099F, 0.04666667F)}))
        ' Same values as "constructor", on the drawing-lab-source frame.
        result.Add("drawing_lab", New Entry("drawing-lab-source", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.0028169F, 0.03F, 0.9943662F, 0.9655555F)}))
        ' Four boxes from X 0.1957746 to 0.3366197 with uneven row spacing, then three lower ones.
        ' The last two of those meet at 0.1978873.
        result.Add("drawing_lab.sheet", New Entry("drawing-lab-sheet", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.1957746F, 0.1611111F, 0.1408451F, 0.03666667F), New System.Drawing.RectangleF(0.1957746F, 0.2455555F, 0.1408451F, 0.03555556F), New System.Drawing.RectangleF(0.1957746F, 0.2877778F, 0.1408451F, 0.03555556F), New System.Drawing.RectangleF(0.1957746F, 0.3544444F, 0.1408451F, 0.03555556F), New System.Drawing.RectangleF(0.134507F, 0.8077778F, 0.1394366F, 0.04666667F), New System.Drawing.RectangleF(0.02676056F, 0.8511111F, 0.1711268F, 0.04666667F), New System.Drawing.RectangleF(0.1978873F, 0.8511111F, 0.09014084F, 0.04666667F)}))
        ' This box and the first "drawing_lab.views" box are the same: X 0.02464789 to 0.32676059,
        ' Y 0.2955556 to 0.9077778.
        result.Add("drawing_lab.limits", New Entry("drawing-lab-views", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02464789F, 0.2955556F, 0.3021127F, 0.6122222F)}))
        ' After the shared box come two boxes on row 0.1622222 that meet at 0.1429577.
        result.Add("drawing_lab.views", New Entry("drawing-lab-views", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02464789F, 0.2955556F, 0.3021127F, 0.6122222F), New System.Drawing.RectangleF(0.02464789F, 0.1622222F, 0.1183099F, 0.04666667F), New System.Drawing.RectangleF(0.1429577F, 0.1622222F, 0.1077465F, 0.04666667F)}))
        ' The first box ends at Y 0.2577778, above the views box. The second lies within that
        ' box's area, and the third spans X 0.02957746 to 0.32183096.
        result.Add("drawing_lab.sections", New Entry("drawing-lab-views", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02464789F, 0.2111111F, 0.1394366F, 0.04666667F), New System.Drawing.RectangleF(0.1056338F, 0.3466667F, 0.09507042F, 0.04333333F), New System.Drawing.RectangleF(0.02957746F, 0.8177778F, 0.2922535F, 0.04333333F)}))
        ' "drawing_lab.dimensions" and "drawing_lab.leaders_levels" share X 0.02394366 to
        ' 0.33943666 and Y 0.1566667 to 0.8622223, so both change together.
        result.Add("drawing_lab.dimensions", New Entry("drawing-lab-annotations", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02394366F, 0.1566667F, 0.315493F, 0.7055556F)}))
        result.Add("drawing_lab.leaders_levels", New Entry("drawing-lab-annotations", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02394366F, 0.1566667F, 0.315493F, 0.7055556F)}))
        ' Spans X 0.3570423 to 0.9838028 and Y 0.12 to 0.1666667.
        result.Add("drawing_lab.palette", New Entry("drawing-lab-annotations", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.3570423F, 0.12F, 0.6267605F, 0.04666667F)}))
        ' Three boxes that meet end to end at 0.1091549 and 0.178169. They start at 0.8611111,
        ' 0.0011112 above the bottom of the shared annotations box.
        result.Add("drawing_lab.edit", New Entry("drawing-lab-annotations", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02183099F, 0.8611111F, 0.08732394F, 0.04555555F), New System.Drawing.RectangleF(0.1091549F, 0.8611111F, 0.06901409F, 0.04555555F), New System.Drawing.RectangleF(0.178169F, 0.8611111F, 0.1577465F, 0.04555555F)}))
        ' Three stacked boxes: Y 0.2088889 to 0.5822222, 0.6111111 to 0.7711111, and 0.8522222 to
        ' 0.9055555.
        result.Add("drawing_lab.plan_layers", New Entry("drawing-lab-plan-layers", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02816901F, 0.2088889F, 0.3070422F, 0.3733333F), New System.Drawing.RectangleF(0.02464789F, 0.6111111F, 0.3140845F, 0.16F), New System.Drawing.RectangleF(0.02605634F, 0.8522222F, 0.3112676F, 0.05333333F)}))
        ' Five boxes from X 0.02676056 to 0.20492956. The rows are 0.0433333 apart but 0.04666667
        ' tall, so each overlaps the next by 0.0033334. The last ends at 0.6722223.
        result.Add("drawing_lab.files", New Entry("drawing-lab-files", New System.Drawing.RectangleF() {New System.Drawing.RectangleF(0.02676056F, 0.4522222F, 0.178169F, 0.04666667F), New System.Drawing.RectangleF(0.02676056F, 0.4955555F, 0.178169F, 0.04666667F), New System.Drawing.RectangleF(0.02676056F, 0.5388889F, 0.178169F, 0.04666667F), New System.Drawing.RectangleF(0.02676056F, 0.5822222F, 0.178169F, 0.04666667F), New System.Drawing.RectangleF(0.02676056F, 0.6255556F, 0.178169F, 0.04666667F)}))

        ' After this return nothing adds to or removes from the dictionary. TryGet only reads it,
        ' so concurrent lookups never see a half-built table.
        Return result
    End Function

    ''' <summary>
    ''' Pairs one frame name with its rectangles. It is private, so it is reachable only through the
    ''' dictionary built in CreateEntries.
    ''' </summary>
    Private NotInheritable Class Entry
        ''' <summary>
        ''' Names the screenshot frame. Several topics share one frame and differ only in their
        ''' rectangles.
        ''' </summary>
        Friend ReadOnly Frame As String
        ''' <summary>
        ''' ReadOnly fixes only which array this field refers to. Code holding the reference can
        ''' still assign the array's elements. That is why TryGet hands out a clone and never this
        ''' array itself.
        ''' </summary>
        Friend ReadOnly Hotspots() As System.Drawing.RectangleF

        ''' <summary>
        ''' hotspotValues must not be Nothing, since TryGet calls Clone on it for every hit. Every
        ''' entry in CreateEntries passes a non-empty array.
        ''' </summary>
        Friend Sub New(frameValue As String, hotspotValues As System.Drawing.RectangleF())
            ' The frame name is stored without a check, and TryGet hands out whatever value is
            ' given here.
            Frame = frameValue
            ' The array is stored as given, not copied. Every call in CreateEntries builds a fresh
            ' array literal, so no two entries share one, even where their rectangles are equal.
            ' Nothing outside this class holds a reference to a stored array.
            Hotspots = hotspotValues
        End Sub
    End Class

End Class
