''' <summary>
''' Abutments (command CreateLastPillarsBridge): the cap (nozzle), back wall, wing walls and return
''' wings with the shared parts of one end support, previewed live and placed through ProjectBridge.
''' </summary>
Friend NotInheritable Class FormCreateLastPillars
    Inherits SupportPillarFormBase

    ''' <summary>
    ''' The nozzle's own rows come first and the shared CapRows follow, so one grid holds both.
    ''' ReadOwnModels and LoadOwnModels pass this same array, which keeps reading and loading on the
    ''' same rows. CapDrain and SetCapClearance in the base class find heightDrain, offsetLeftRack
    ''' and offsetRightRack here through CapGrid.
    ''' </summary>
    Private Shared ReadOnly NozzleRows As SupportParameterRow() = {
        New SupportParameterRow("bridge_nozzle_height", "Высота насадки, м", 1.0, "Height"),
        New SupportParameterRow("bridge_nozzle_width", "Ширина насадки, м", 1.5, "Width"),
        New SupportParameterRow("bridge_nozzle_cabwidth", "Ширина под шкафную стенку, м", 0.5, "CabinetWidth"),
        New SupportParameterRow("heightBottomNozzle", "Высота нижней части, м", 0.0, "HeightBottom")}.Concat(CapRows).ToArray()
    ''' <summary>
    ''' Most rows default to 0 and switch their feature off, as the labels say. A wall height of 0
    ''' runs the wall up to the project surface. A tooth width of 0 means the wall has no tooth.
    ''' </summary>
    Private Shared ReadOnly CabinetWallRows As SupportParameterRow() = {
        New SupportParameterRow("bridge_cabwall_width", "Толщина стенки, м", 0.4, "Width"),
        New SupportParameterRow("bridge_cabwall_height", "Высота стенки (0 — до проектной поверхности), м", 0.0, "Height"),
        New SupportParameterRow("offsetProjectSurface", "Отступ от проектной поверхности, м", 0.0, "OffsetProjectSurface"),
        New SupportParameterRow("widthPl", "Ширина зуба (0 — без зуба), м", 0.0, "WidthPl"),
        New SupportParameterRow("heightPl", "Высота зуба, м", 0.0, "HeightPl"),
        New SupportParameterRow("lenghtPl", "Длина зуба, м", 0.0, "LenghtPl"),
        New SupportParameterRow("fullLenghtPl", "Полная длина зуба, м", 0.0, "FullLenghtPl"),
        New SupportParameterRow("heightTopPl", "Высота от верха стенки, м", 0.0, "HeightTopPl"),
        New SupportParameterRow("widthUPl", "Ширина вута, м", 0.0, "WidthUPl"),
        New SupportParameterRow("heightUPl", "Высота вута, м", 0.0, "HeightUPl")}

    ''' <summary>
    ''' Passes the abutment support kind, the LastPillar class (which selects the support axes and
    ''' the scheme folder) and two titles. The first title labels the pile layout editor and the
    ''' second is the window caption. InitializeForm runs after MyBase.New so that AddOwnTabs can
    ''' build this form's grids.
    ''' </summary>
    Public Sub New()
        MyBase.New(SupportRelayoutReconciler.SupportKind.Last, StructureElement.classStructure.LastPillar, "Насадка", "Крайние опоры")
        InitializeForm()
    End Sub

    ''' <summary>Wing wall rows of one side; the tags carry the side (lefthand / righthand).</summary>
    Private Shared Function HandRows(side As String) As SupportParameterRow()
        ' For "left" the tags become "bridge_lefthand_length", "bridge_lefthand_width" and so on.
        ' ApplyNozzleThickness writes to "bridge_lefthand_width" and "bridge_righthand_width" by
        ' these exact tags, and CopyLeftToRight swaps "lefthand" for "righthand". Both depend on
        ' this pattern.
        Dim prefix = "bridge_" & side & "hand_"
        ' Each call builds new row objects, but the tags are the same every time. That is why
        ' ReadOwnModels and LoadOwnModels can call HandRows again instead of keeping the array
        ' from AddOwnTabs. The widthCornice row has no prefix, so both wing grids use the same tag
        ' for it.
        Return {
            New SupportParameterRow(prefix & "length", "Длина крыла, м", 3.0, "Length"),
            New SupportParameterRow(prefix & "width", "Толщина крыла, м", 0.4, "Width"),
            New SupportParameterRow(prefix & "height", "Высота крыла (0 — по насадке), м", 0.0, "Height"),
            New SupportParameterRow(prefix & "lk", "Длина консоли, м", 0.0, "Lk"),
            New SupportParameterRow(prefix & "h1", "Высота h1, м", 0.0, "H1"),
            New SupportParameterRow(prefix & "h2", "Высота h2, м", 0.0, "H2"),
            New SupportParameterRow(prefix & "caplength", "Длина до фасада насадки, м", 0.0, "CapLength"),
            New SupportParameterRow("widthCornice", "Ширина карниза, м", 0.0, "WidthCornice")}
    End Function

    ''' <summary>Return wing rows of one side; the tags carry the side (postcardleft / postcardright).</summary>
    Private Shared Function PostcardRows(side As String) As SupportParameterRow()
        ' For "left" the tags become "bridge_postcardleft_length" and so on. CopyLeftToRight maps
        ' them to the right side by replacing "postcardleft" with "postcardright".
        Dim prefix = "bridge_postcard" & side & "_"
        Return {
            New SupportParameterRow(prefix & "length", "Длина открылка, м", 2.0, "Length"),
            New SupportParameterRow(prefix & "thickness", "Толщина, м", 0.3, "Thickness"),
            New SupportParameterRow(prefix & "lengthb", "Длина до фасада насадки, м", 0.0, "LengthB"),
            New SupportParameterRow(prefix & "heightс", "Высота у стенки, м", 0.0, "HeightC"),
            New SupportParameterRow(prefix & "heightn", "Высота на конце, м", 0.0, "HeightN")}
    End Function

    ''' <summary>
    ''' Runs from InitializeForm before the shared tabs are added, so these six pages come first in
    ''' the element tabs. Every grid has one value column, column 1, which is the only column the
    ''' read, load and copy code uses.
    ''' </summary>
    Protected Overrides Sub AddOwnTabs(tabs As TabControl)
        DGV_Nozzle = SupportParameterGrid.Create("DGV_Nozzle", NozzleRows, 1, "Насадка")
        ' CapGrid must point to the nozzle grid. The base class reads the cap's heightDrain (for
        ' the bearing height dialog) and writes the rack face clearances (from the rack layout
        ' dialog) through this field.
        CapGrid = DGV_Nozzle
        DGV_CabinetWall = SupportParameterGrid.Create("DGV_CabinetWall", CabinetWallRows, 1, "Стенка")
        DGV_LeftHand = SupportParameterGrid.Create("DGV_LeftHand", HandRows("left"), 1, "Левое крыло")
        DGV_RightHand = SupportParameterGrid.Create("DGV_RightHand", HandRows("right"), 1, "Правое крыло")
        DGV_LeftPostcard = SupportParameterGrid.Create("DGV_LeftPostcard", PostcardRows("left"), 1, "Левый открылок")
        DGV_RightPostcard = SupportParameterGrid.Create("DGV_RightPostcard", PostcardRows("right"), 1, "Правый открылок")
        ' The model list shows the library's element models. The first one is selected only when
        ' the library has any; with an empty library nothing is selected.
        CB_ModelNozzle.Items.AddRange(ElementModelNames())
        If CB_ModelNozzle.Items.Count > 0 Then CB_ModelNozzle.SelectedIndex = 0
        tabs.TabPages.Add(ElementPage("Насадка", DGV_Nozzle, Caption("Модель TLC"), CB_ModelNozzle))
        tabs.TabPages.Add(ElementPage("Шкафная стенка", DGV_CabinetWall, ChB_FixedHeightCabinetWall))
        tabs.TabPages.Add(ElementPage("Левое крыло", DGV_LeftHand, ChB_HandsNozzleThickness))
        ' The button copies every left wing value onto the right wing row with the matching tag.
        ' Any exception the copy throws is shown by ToolButton.
        tabs.TabPages.Add(ElementPage("Правое крыло", DGV_RightHand,
            ToolButton("Btn_RightHandFromLeft", "Взять с левого крыла", Sub() CopyLeftToRight(DGV_LeftHand, DGV_RightHand, "lefthand", "righthand"))))
        tabs.TabPages.Add(ElementPage("Левый открылок", DGV_LeftPostcard))
        tabs.TabPages.Add(ElementPage("Правый открылок", DGV_RightPostcard,
            ToolButton("Btn_RightPostcardFromLeft", "Взять с левого открылка", Sub() CopyLeftToRight(DGV_LeftPostcard, DGV_RightPostcard, "postcardleft", "postcardright"))))
        ' Ticking the box copies the nozzle width into both wing thicknesses at once. Unticking it
        ' returns early in ApplyNozzleThickness, so the wings keep the last copied width.
        AddHandler ChB_HandsNozzleThickness.CheckedChanged, Sub() ApplyNozzleThickness()
    End Sub

    ''' <summary>
    ''' For each row of the left grid, the tag is turned into its right-side form and column 1's
    ''' value is written to the right grid. For example, "bridge_lefthand_h1" becomes
    ''' "bridge_righthand_h1". A tag without the side key, such as widthCornice, stays the same, so
    ''' its value is copied into the right grid's row with that same tag.
    ''' </summary>
    Private Shared Sub CopyLeftToRight(left As DataGridView, right As DataGridView, leftKey As String, rightKey As String)
        For Each row As DataGridViewRow In left.Rows
            SupportParameterGrid.SetValue(right, Convert.ToString(row.Tag).Replace(leftKey, rightKey), 1, row.Cells(1).Value)
        Next
    End Sub

    ''' <summary>With the box checked, both wings take the nozzle width as their thickness.</summary>
    Private Sub ApplyNozzleThickness()
        ' Returns without a change while the box is unticked, so the wing thicknesses stay as the
        ' user typed them.
        If Not ChB_HandsNozzleThickness.Checked Then Return
        ' Column 1 of the nozzle grid is read as it stands and written unchanged into both wing
        ' width rows.
        Dim width = SupportParameterGrid.Value(DGV_Nozzle, "bridge_nozzle_width", 1)
        SupportParameterGrid.SetValue(DGV_LeftHand, "bridge_lefthand_width", 1, width)
        SupportParameterGrid.SetValue(DGV_RightHand, "bridge_righthand_width", 1, width)
    End Sub

    ''' <summary>
    ''' Called by the base ReadModels after the shared parts are read, once per sub-support number.
    ''' ApplyNozzleThickness runs first, so a nozzle width edited after the box was ticked still
    ''' reaches both wings before they are read. Every element gets the support number and the
    ''' sub-support number. The wing and return wing sides are set here in code, not read from the
    ''' grids.
    ''' </summary>
    Protected Overrides Sub ReadOwnModels(models As SupportPillarModels, subNumber As Integer)
        Dim definition = Me.Definition(subNumber)
        ApplyNozzleThickness()
        ' The beam range and rows come from the sub-support's definition, not from the grid.
        ' BeamRows is copied into a new list, or stays Nothing, so the nozzle does not share the
        ' definition's list.
        Dim nozzle As New NozzlePillar With {
            .NumberPillar = numberPillar, .Number = subNumber,
            .BeamFrom = definition.BeamFrom, .BeamTo = definition.BeamTo,
            .BeamRows = If(definition.BeamRows Is Nothing, Nothing, New List(Of Integer)(definition.BeamRows))}
        SupportParameterGrid.ReadInto(DGV_Nozzle, 1, NozzleRows, nozzle)
        ' models.Cap is typed as PillarElement. Placement, Drawing, BuildPlan and CaptureFront
        ' below cast it back to NozzlePillar.
        models.Cap = nozzle
        models.CabinetWall = New CabinetWallPillar With {.NumberPillar = numberPillar, .Number = subNumber}
        SupportParameterGrid.ReadInto(DGV_CabinetWall, 1, CabinetWallRows, models.CabinetWall)
        ' Each wing stores the sub-support number twice, as Number and as NumberSubPillar.
        ' SideHand tells the two wings apart.
        models.LeftHand = New HandPillar With {.NumberPillar = numberPillar, .Number = subNumber, .NumberSubPillar = subNumber, .SideHand = Pillar.SidePillarElement.Left}
        SupportParameterGrid.ReadInto(DGV_LeftHand, 1, HandRows("left"), models.LeftHand)
        models.RightHand = New HandPillar With {.NumberPillar = numberPillar, .Number = subNumber, .NumberSubPillar = subNumber, .SideHand = Pillar.SidePillarElement.Right}
        SupportParameterGrid.ReadInto(DGV_RightHand, 1, HandRows("right"), models.RightHand)
        ' The return wings follow the same pattern, with the side in SidePostcard.
        models.LeftPostcard = New PostcardPillar With {.NumberPillar = numberPillar, .Number = subNumber, .NumberSubPillar = subNumber, .SidePostcard = Pillar.SidePillarElement.Left}
        SupportParameterGrid.ReadInto(DGV_LeftPostcard, 1, PostcardRows("left"), models.LeftPostcard)
        models.RightPostcard = New PostcardPillar With {.NumberPillar = numberPillar, .Number = subNumber, .NumberSubPillar = subNumber, .SidePostcard = Pillar.SidePillarElement.Right}
        SupportParameterGrid.ReadInto(DGV_RightPostcard, 1, PostcardRows("right"), models.RightPostcard)
    End Sub

    ''' <summary>
    ''' Called from the base LoadGroup after the shared grids are filled. For each element, it takes
    ''' the first stored record of this support and sub-support. Where no record exists, that grid
    ''' keeps the values it already shows.
    ''' </summary>
    Protected Overrides Sub LoadOwnModels(subNumber As Integer)
        Dim nozzle = NozzlePillar.getAxis(objects, numberPillar, subNumber).FirstOrDefault()
        ' WriteFrom fills column 1 of the nozzle grid from the stored nozzle, using the same rows
        ' that ReadOwnModels reads from.
        If nozzle IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_Nozzle, 1, NozzleRows, nozzle.getNozzlePillar())
        Dim wall = CabinetWallPillar.getAxis(objects, numberPillar, subNumber).FirstOrDefault()
        If wall IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_CabinetWall, 1, CabinetWallRows, wall.getCabinetWallPillar())
        Dim leftHand = HandPillar.getHandPillar(objects, numberPillar, Pillar.SidePillarElement.Left, subNumber).FirstOrDefault()
        If leftHand IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_LeftHand, 1, HandRows("left"), leftHand.getHandPillar())
        Dim rightHand = HandPillar.getHandPillar(objects, numberPillar, Pillar.SidePillarElement.Right, subNumber).FirstOrDefault()
        If rightHand IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_RightHand, 1, HandRows("right"), rightHand.getHandPillar())
        Dim leftPostcard = PostcardPillar.getPostcardPillar(objects, numberPillar, Pillar.SidePillarElement.Left, subNumber).FirstOrDefault()
        If leftPostcard IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_LeftPostcard, 1, PostcardRows("left"), leftPostcard.getPostcardPillar())
        Dim rightPostcard = PostcardPillar.getPostcardPillar(objects, numberPillar, Pillar.SidePillarElement.Right, subNumber).FirstOrDefault()
        If rightPostcard IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_RightPostcard, 1, PostcardRows("right"), rightPostcard.getPostcardPillar())
    End Sub

    ''' <summary>
    ''' The calculation pass, used both by the preview and by AcceptSupport before drawing.
    ''' PlacementAxis hands over a copy of the support axis that carries the options now in the
    ''' form, together with the project alignment.
    ''' </summary>
    Protected Overrides Sub Placement(pb As ProjectBridge, models As SupportPillarModels, items As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        pb.PlacementLastPillar(PlacementAxis(models), DirectCast(models.Cap, NozzlePillar), models.Bearings, models.CabinetWall,
                               models.LeftHand, models.RightHand, models.LeftPostcard, models.RightPostcard,
                               models.Racks, models.Grillage, models.Preparation, models.Piles, items,
                               pb.ProjectSurface, pb.EgSurface, pb.ProjectAlignment)
    End Sub

    ''' <summary>
    ''' Only AcceptSupport calls this, inside the appearance rebuild scope. It needs the real
    ''' support axis, and RequirePillarAxis throws when the support has none. Where Placement passes
    ''' the alignment it passes Nothing, and it adds the template XML.
    ''' </summary>
    Protected Overrides Sub Drawing(pb As ProjectBridge, models As SupportPillarModels, items As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        pb.DrawingLastPillar(RequirePillarAxis(), DirectCast(models.Cap, NozzlePillar), models.Bearings, models.CabinetWall,
                             models.LeftHand, models.RightHand, models.LeftPostcard, models.RightPostcard,
                             models.Racks, models.Grillage, models.Preparation, models.Piles, items,
                             pb.ProjectSurface, pb.EgSurface, Nothing, RopExample1.RopExample1Module.TemplateXml)
    End Sub

    ''' <summary>
    ''' The preview plan, used only for the status line, takes the piles as the grids read them. The
    ''' final plan takes the piles through EffectivePiles with the support and the grillage first.
    ''' </summary>
    Protected Overrides Function BuildPlan(models As SupportPillarModels, preview As Boolean) As SupportRelayoutPlan
        Dim nozzle = DirectCast(models.Cap, NozzlePillar)
        If preview Then
            Return SupportRelayoutReconciler.BuildLastPreviewPlan(bridgeAxis.IdStructure, numberPillar, models.Pillar, nozzle, models.Bearings,
                                                                  models.CabinetWall, models.LeftHand, models.RightHand, models.LeftPostcard,
                                                                  models.RightPostcard, models.Racks, models.Grillage, models.Preparation, models.Piles)
        End If
        Return SupportRelayoutReconciler.BuildLastPlan(bridgeAxis.IdStructure, numberPillar, models.Pillar, nozzle, models.Bearings,
                                                       models.CabinetWall, models.LeftHand, models.RightHand, models.LeftPostcard,
                                                       models.RightPostcard, models.Racks, models.Grillage, models.Preparation,
                                                       SupportRelayoutReconciler.EffectivePiles(models.Pillar, models.Grillage, models.Piles))
    End Function

    ''' <summary>
    ''' Builds the front section source from the nozzle, the walls, the wings and the shared parts.
    ''' RunPreview adds the piles afterwards.
    ''' </summary>
    Protected Overrides Function CaptureFront(scope As DrawingCore.SupportScope, owner As Integer, frame As DrawingCore.SourceFrame, models As SupportPillarModels) As SupportFrontSourceSnapshot
        Return SupportFrontCaptureBuilder.BuildLast(scope, owner, frame, DirectCast(models.Cap, NozzlePillar), models.Bearings, models.CabinetWall,
                                                    models.LeftHand, models.RightHand, models.LeftPostcard, models.RightPostcard,
                                                    models.Racks, models.Grillage, models.Preparation)
    End Function
End Class
