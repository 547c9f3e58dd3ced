''' <summary>
''' Intermediate piers (command CreateMiddlePillarsBridge): the rigel and the shared parts of one
''' support, previewed live and placed through ProjectBridge.
''' </summary>
Friend NotInheritable Class FormCreateMiddlePillars
    Inherits SupportPillarFormBase

    ''' <summary>
    ''' The rigel's own rows come first and the shared CapRows follow. ReadOwnModels and
    ''' LoadOwnModels use this same array, and the base class finds heightDrain and the rack
    ''' clearances here through CapGrid.
    ''' </summary>
    Private Shared ReadOnly RigelRows As SupportParameterRow() = {
        New SupportParameterRow("bridge_rigel_height", "Высота ригеля, м", 1.2, "Height"),
        New SupportParameterRow("bridge_rigel_width", "Ширина ригеля, м", 1.6, "Width"),
        New SupportParameterRow("bridge_rigel_face_height", "Высота торца, м", 0.8, "FaceHeight"),
        New SupportParameterRow("minElevationBeams", "Запас под низом балок, м", 0.0, "MinElevationBeams"),
        New SupportParameterRow("bridge_rigel_bevel_rack_left", "Скос над стойкой слева, м", 0.0, "BevelRackLeft"),
        New SupportParameterRow("bridge_rigel_bevel_rack_right", "Скос над стойкой справа, м", 0.0, "BevelRackRight")}.Concat(CapRows).ToArray()

    ''' <summary>
    ''' Passes the pier support kind, the MiddlePillar class (which selects the support axes and the
    ''' scheme folder), the rigel title for the pile editor and the window caption. InitializeForm
    ''' then adds the rigel tab before the shared tabs.
    ''' </summary>
    Public Sub New()
        MyBase.New(SupportRelayoutReconciler.SupportKind.Middle, StructureElement.classStructure.MiddlePillar, "Ригель", "Промежуточные опоры")
        InitializeForm()
    End Sub

    ''' <summary>
    ''' The pier adds one page only: the rigel grid with its model choice. All other tabs come from
    ''' the base class.
    ''' </summary>
    Protected Overrides Sub AddOwnTabs(tabs As TabControl)
        DGV_Rigel = SupportParameterGrid.Create("DGV_Rigel", RigelRows, 1, "Ригель")
        ' The base class reads heightDrain and writes the rack face clearances through CapGrid, so
        ' it must point to the rigel grid.
        CapGrid = DGV_Rigel
        CB_ModelRigel.Items.AddRange(ElementModelNames())
        If CB_ModelRigel.Items.Count > 0 Then CB_ModelRigel.SelectedIndex = 0
        tabs.TabPages.Add(ElementPage("Ригель", DGV_Rigel, Caption("Модель TLC"), CB_ModelRigel))
    End Sub

    ''' <summary>
    ''' Sets only models.Cap. The wall, wing and return wing fields stay Nothing for a pier. The
    ''' beam range and rows come from the sub-support's definition, and BeamRows is copied into a
    ''' new list.
    ''' </summary>
    Protected Overrides Sub ReadOwnModels(models As SupportPillarModels, subNumber As Integer)
        Dim definition = Me.Definition(subNumber)
        Dim rigel As New RigelPillar With {
            .NumberPillar = numberPillar, .Number = subNumber,
            .BeamFrom = definition.BeamFrom, .BeamTo = definition.BeamTo,
            .BeamRows = If(definition.BeamRows Is Nothing, Nothing, New List(Of Integer)(definition.BeamRows))}
        SupportParameterGrid.ReadInto(DGV_Rigel, 1, RigelRows, rigel)
        models.Cap = rigel
    End Sub

    ''' <summary>
    ''' Returns quietly when there are no objects or no rigel list. Otherwise it takes the first
    ''' rigel record that IsExactRoot matches to this support and sub-support number. When none
    ''' matches, the grid keeps its current values.
    ''' </summary>
    Protected Overrides Sub LoadOwnModels(subNumber As Integer)
        Dim items As List(Of StructureElement) = Nothing
        If objects Is Nothing OrElse Not objects.TryGetValue(StructureElement.typeObject.axisRigel, items) OrElse items Is Nothing Then Return
        Dim stored = items.Where(Function(item) SupportFormState.IsExactRoot(item, StructureElement.typeObject.axisRigel, numberPillar, subNumber)).FirstOrDefault()
        If stored IsNot Nothing Then SupportParameterGrid.WriteFrom(DGV_Rigel, 1, RigelRows, stored.getRigelPillar())
    End Sub

    ''' <summary>
    ''' The calculation pass for preview and acceptance. The axis copy from PlacementAxis carries
    ''' the form's current options.
    ''' </summary>
    Protected Overrides Sub Placement(pb As ProjectBridge, models As SupportPillarModels, items As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        pb.PlacementMiddlePillar(PlacementAxis(models), DirectCast(models.Cap, RigelPillar), models.Bearings, models.Racks, models.Grillage,
                                 models.Preparation, models.Piles, items, pb.ProjectSurface, pb.EgSurface, pb.ProjectAlignment)
    End Sub

    ''' <summary>
    ''' Used only while accepting. It throws through RequirePillarAxis when the support axis is
    ''' missing, and it passes the template XML instead of the alignment.
    ''' </summary>
    Protected Overrides Sub Drawing(pb As ProjectBridge, models As SupportPillarModels, items As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        pb.DrawingMiddlePillar(RequirePillarAxis(), DirectCast(models.Cap, RigelPillar), models.Bearings, models.Racks, models.Grillage,
                               models.Preparation, models.Piles, items, pb.ProjectSurface, pb.EgSurface, Nothing, RopExample1.RopExample1Module.TemplateXml)
    End Sub

    ''' <summary>
    ''' As for the abutment, the preview plan takes the grid piles as read and the final plan takes
    ''' them through EffectivePiles.
    ''' </summary>
    Protected Overrides Function BuildPlan(models As SupportPillarModels, preview As Boolean) As SupportRelayoutPlan
        Dim rigel = DirectCast(models.Cap, RigelPillar)
        If preview Then
            Return SupportRelayoutReconciler.BuildMiddlePreviewPlan(bridgeAxis.IdStructure, numberPillar, models.Pillar, rigel, models.Bearings,
                                                                    models.Racks, models.Grillage, models.Preparation, models.Piles)
        End If
        Return SupportRelayoutReconciler.BuildMiddlePlan(bridgeAxis.IdStructure, numberPillar, models.Pillar, rigel, models.Bearings,
                                                         models.Racks, models.Grillage, models.Preparation,
                                                         SupportRelayoutReconciler.EffectivePiles(models.Pillar, models.Grillage, models.Piles))
    End Function

    ''' <summary>
    ''' The front section source from the rigel, bearings, racks, grillage and preparation.
    ''' RunPreview appends the piles when they apply.
    ''' </summary>
    Protected Overrides Function CaptureFront(scope As DrawingCore.SupportScope, owner As Integer, frame As DrawingCore.SourceFrame, models As SupportPillarModels) As SupportFrontSourceSnapshot
        Return SupportFrontCaptureBuilder.BuildMiddle(scope, owner, frame, DirectCast(models.Cap, RigelPillar), models.Bearings, models.Racks,
                                                      models.Grillage, models.Preparation)
    End Function
End Class
