''' <summary>
''' Snapshots the values of named controls under a root control into Values, keyed by control name,
''' and writes them back later. Capture walks the tree depth first and stores check states, numeric
''' values, texts and raw grid rows. CaptureWithSubFermenterSpan instead stores DGV_SubFermenter and
''' DGV_Piles as structured grid states. Restore runs two passes, with non-grid controls first and
''' grids second. An instance also keeps deep-cloned current and legacy pile grid drafts, and shared
''' helpers fill a pillar's missing support instances and copy structure elements for calculation.
''' </summary>
Friend NotInheritable Class SupportFormState
    ''' <summary>
    ''' Names are compared ordinally, so case matters. Each maps to a Boolean, Decimal, String,
    ''' List(Of Object()), SupportSubFermenterState or SupportPileGridState, depending on the
    ''' control. If two nested controls share a name, the one visited later overwrites the earlier
    ''' entry.
    ''' </summary>
    Friend ReadOnly Values As Dictionary(Of String, Object)
    Private sharedPhysicalSubFermenterGrid As SupportPileGridState
    Private legacySubFermenterGridDraft As SupportPileGridState
    Private sharedPhysicalSubFermenterGridCanonicalized As Boolean

    Public Sub New()
        Values = New Dictionary(Of String, Object)(StringComparer.Ordinal)
    End Sub

    Friend Sub SetSharedPhysicalSubFermenterDraft(currentGrid As SupportPileGridState,
                                                  legacyGrid As SupportPileGridState,
                                                  canonicalized As Boolean)
        ' Both grids are stored as clones, so later edits to the caller's grid states do not reach
        ' the draft. A Nothing grid stays Nothing.
        sharedPhysicalSubFermenterGrid = If(currentGrid Is Nothing, Nothing, currentGrid.DeepClone())
        legacySubFermenterGridDraft = If(legacyGrid Is Nothing, Nothing, legacyGrid.DeepClone())
        ' The flag is kept only when a legacy grid came with it, so passing True without a legacy
        ' grid still stores False.
        sharedPhysicalSubFermenterGridCanonicalized = canonicalized AndAlso legacyGrid IsNot Nothing
    End Sub

    Friend Function SharedPhysicalSubFermenterGridSnapshot() As SupportPileGridState
        ' Each call returns a new clone, so callers may change the result without altering the
        ' stored draft.
        Return If(sharedPhysicalSubFermenterGrid Is Nothing, Nothing, sharedPhysicalSubFermenterGrid.DeepClone())
    End Function

    Friend Function LegacySubFermenterGridSnapshot() As SupportPileGridState
        Return If(legacySubFermenterGridDraft Is Nothing, Nothing, legacySubFermenterGridDraft.DeepClone())
    End Function

    Friend ReadOnly Property HasCanonicalizedSharedPhysicalSubFermenterGrid As Boolean
        Get
            Return sharedPhysicalSubFermenterGridCanonicalized
        End Get
    End Property

    ''' <summary>
    ''' In plain mode every grid, including the sub-fermenter and pile grids, is stored as
    ''' positional row arrays.
    ''' </summary>
    Friend Shared Function Capture(root As Control) As SupportFormState
        Dim state As SupportFormState
        state = New SupportFormState()
        CaptureChildren(root, state, False, Nothing)
        Return state
    End Function

    ''' <summary>
    ''' In keyed mode, span is handed to SupportSubFermenterState.Capture and used when the
    ''' sub-fermenter grid has no span identity row.
    ''' </summary>
    Friend Shared Function CaptureWithSubFermenterSpan(root As Control, span As Integer?) As SupportFormState
        Dim state As SupportFormState
        state = New SupportFormState()
        CaptureChildren(root, state, True, span)
        Return state
    End Function

    ''' <summary>
    ''' Fills in the support instances a pillar lacks, creating each one through
    ''' ResolveSupportInstance. When exactly one element of rootType matches the pillar and instance
    ''' number, its rigel or nozzle pillar data supplies BeamFrom, BeamTo and BeamRows before
    ''' SetSupportInstance stores the instance.
    ''' </summary>
    Friend Shared Sub MaterializeSupportInstances(pillar As Pillar,
                                                  count As Integer,
                                                  objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                                  rootType As StructureElement.typeObject)
        Dim instanceNumber As Integer
        Dim maximumNumber As Integer

        If pillar Is Nothing Then Return
        ' The range always starts at 1 and covers at least number 1: a count of 0 or -2 gives 1 to
        ' 1, while a count of 3 gives 1, 2 and 3.
        maximumNumber = Math.Max(1, count)
        For instanceNumber = 1 To maximumNumber
            ' Numbers the pillar already holds are skipped, so existing instances are not replaced
            ' here.
            If pillar.SupportInstances.Any(Function(item) item IsNot Nothing AndAlso item.Number = instanceNumber) Then Continue For
            Dim instance As SupportInstanceDefinition = pillar.ResolveSupportInstance(instanceNumber)
            If objects IsNot Nothing AndAlso
               objects.ContainsKey(rootType) AndAlso
               objects(rootType) IsNot Nothing Then
                Dim elements As List(Of StructureElement)
                elements = objects(rootType).Where(Function(item) SupportFormState.IsExactRoot(item, rootType, pillar.Number, instanceNumber)).ToList()
                ' With zero or several matching elements, the beam fields stay as
                ' ResolveSupportInstance set them.
                If elements.Count = 1 Then
                    If rootType = StructureElement.typeObject.axisRigel Then
                        Dim rigelPillar As RigelPillar = elements(0).getRigelPillar()
                        If rigelPillar IsNot Nothing Then
                            instance.BeamFrom = rigelPillar.BeamFrom
                            instance.BeamTo = rigelPillar.BeamTo
                            ' The rows are copied into a new list so the instance does not share a
                            ' list with the element's pillar data. A missing list stays Nothing.
                            instance.BeamRows = If(rigelPillar.BeamRows Is Nothing, Nothing, New List(Of Integer)(rigelPillar.BeamRows))
                        End If
                    ElseIf rootType = StructureElement.typeObject.axisNozzle Then
                        Dim nozzlePillar As NozzlePillar = elements(0).getNozzlePillar()
                        If nozzlePillar IsNot Nothing Then
                            instance.BeamFrom = nozzlePillar.BeamFrom
                            instance.BeamTo = nozzlePillar.BeamTo
                            instance.BeamRows = If(nozzlePillar.BeamRows Is Nothing, Nothing, New List(Of Integer)(nozzlePillar.BeamRows))
                        End If
                    End If
                End If
            End If
            pillar.SetSupportInstance(instance)
        Next
    End Sub

    ''' <summary>
    ''' Checks that an element is of rootType and that its KeyParameter JSON holds the given pillar
    ''' in NumberPillar and the given sub-pillar in Number. Sub-pillar numbers below 1 count as 1,
    ''' so 0 matches Number 1. A missing, blank or non-integer value makes the result False.
    ''' </summary>
    Friend Shared Function IsExactRoot(data As StructureElement,
                                       rootType As StructureElement.typeObject,
                                       numberPillar As Integer,
                                       numberSubPillar As Integer) As Boolean
        Dim parsedPillar As Integer
        Dim parsedSubPillar As Integer
        If data Is Nothing OrElse data.Name <> rootType OrElse String.IsNullOrWhiteSpace(data.KeyParameter) Then Return False
        Return Integer.TryParse(FuncJson.getValue(data.KeyParameter, "NumberPillar"), parsedPillar) AndAlso
               parsedPillar = numberPillar AndAlso
               Integer.TryParse(FuncJson.getValue(data.KeyParameter, "Number"), parsedSubPillar) AndAlso
               parsedSubPillar = Math.Max(1, numberSubPillar)
    End Function

    ''' <summary>
    ''' Builds a new element with the listed properties of source but with the given KeyParameter,
    ''' so a calculation can run under another key without changing source. A Nothing source gives
    ''' Nothing.
    ''' </summary>
    Friend Shared Function CloneElementForCalculation(source As StructureElement,
                                                      keyParameter As String) As StructureElement
        Dim clone As StructureElement
        If source Is Nothing Then Return Nothing
        clone = New StructureElement() With {
            .Label = source.Label,
            .ClassBridgeObject = source.ClassBridgeObject,
            .ClassObject = source.ClassObject,
            .Name = source.Name,
            .Description = source.Description,
            .KeyParameter = keyParameter,
            .IdStructure = source.IdStructure,
            .IdElement = source.IdElement,
            .Note = source.Note,
            .DWGEntity = source.DWGEntity
        }
        Return clone
    End Function

    ''' <summary>
    ''' Depth-first walk that stores one entry per named control of a recognised type.
    ''' keyedSubFermenters switches the two special grids to structured states.
    ''' </summary>
    Private Shared Sub CaptureChildren(parent As Control,
                                       state As SupportFormState,
                                       keyedSubFermenters As Boolean,
                                       span As Integer?)
        Dim grid As DataGridView
        Dim rows As List(Of Object())
        For Each child As Control In parent.Controls
            ' Unnamed controls and the two container boxes get no entry of their own, but the
            ' recursion at the end of the loop still visits their children.
            If Not String.IsNullOrEmpty(child.Name) AndAlso
               child.Name <> "SupportGroupBox" AndAlso
               child.Name <> "SupportLayoutModeBox" Then
                If TypeOf child Is DataGridView Then
                    grid = DirectCast(child, DataGridView)
                    If keyedSubFermenters AndAlso child.Name = "DGV_SubFermenter" Then
                        state.Values(child.Name) = SupportSubFermenterState.Capture(grid, span)
                    ElseIf keyedSubFermenters AndAlso child.Name = "DGV_Piles" Then
                        state.Values(child.Name) = SupportPileGridState.Capture(grid)
                    Else
                        rows = New List(Of Object())()
                        For Each row As DataGridViewRow In grid.Rows
                            If row.IsNewRow Then Continue For
                            ' Cell values are stored in column order, so Restore matches them to
                            ' columns by position only.
                            rows.Add(row.Cells.Cast(Of DataGridViewCell)().Select(Function(cell) cell.Value).ToArray())
                        Next
                        state.Values(child.Name) = rows
                    End If
                ElseIf TypeOf child Is CheckBox Then
                    state.Values(child.Name) = DirectCast(child, CheckBox).Checked
                ElseIf TypeOf child Is NumericUpDown Then
                    state.Values(child.Name) = DirectCast(child, NumericUpDown).Value
                ElseIf TypeOf child Is ComboBox Then
                    state.Values(child.Name) = DirectCast(child, ComboBox).Text
                ElseIf TypeOf child Is TextBox Then
                    state.Values(child.Name) = DirectCast(child, TextBox).Text
                End If
            End If
            If child.HasChildren Then CaptureChildren(child, state, keyedSubFermenters, span)
        Next
    End Sub

    ''' <summary>
    ''' Grids are filled only after every other control has received its saved value.
    ''' </summary>
    Friend Sub Restore(root As Control)
        RestoreChildren(root, False)
        RestoreChildren(root, True)
    End Sub

    Private Sub RestoreChildren(parent As Control, gridsOnly As Boolean)
        Dim value As Object = Nothing
        Dim grid As DataGridView
        Dim rows As List(Of Object())
        For Each child As Control In parent.Controls
            ' A control is touched only when its name has a saved entry and its kind matches the
            ' current pass. Controls without an entry keep their current value.
            If Not String.IsNullOrEmpty(child.Name) AndAlso
               child.Name <> "SupportGroupBox" AndAlso
               child.Name <> "SupportLayoutModeBox" AndAlso
               (TypeOf child Is DataGridView) = gridsOnly AndAlso
               Values.TryGetValue(child.Name, value) Then
                If TypeOf child Is DataGridView Then
                    grid = DirectCast(child, DataGridView)
                    Dim subFermenterState As SupportSubFermenterState = TryCast(value, SupportSubFermenterState)
                    Dim pileState As SupportPileGridState = TryCast(value, SupportPileGridState)
                    If subFermenterState IsNot Nothing Then
                        subFermenterState.Restore(grid)
                    ElseIf pileState IsNot Nothing Then
                        pileState.Restore(grid)
                    Else
                        rows = TryCast(value, List(Of Object()))
                        If rows IsNot Nothing Then
                            ' Only rows present in both the saved list and the grid are written,
                            ' and no rows are added. For example, saving 5 rows into a grid of 3
                            ' writes 3 rows, and extra saved columns are dropped the same way.
                            For rowIndex = 0 To Math.Min(rows.Count, grid.Rows.Count) - 1
                                If grid.Rows(rowIndex).IsNewRow Then Continue For
                                For columnIndex = 0 To Math.Min(rows(rowIndex).Length, grid.Columns.Count) - 1
                                    grid.Rows(rowIndex).Cells(columnIndex).Value = rows(rowIndex)(columnIndex)
                                Next
                            Next
                            ' Grid rows beyond the saved count are blanked, skipping the new-row
                            ' placeholder. For example, 2 saved rows restored into a grid of 4
                            ' clears rows 2 and 3.
                            For rowIndex = rows.Count To grid.Rows.Count - 1
                                If grid.Rows(rowIndex).IsNewRow Then Continue For
                                For columnIndex = 0 To grid.Columns.Count - 1
                                    grid.Rows(rowIndex).Cells(columnIndex).Value = Nothing
                                Next
                            Next
                        End If
                    End If
                ElseIf TypeOf child Is CheckBox Then
                    DirectCast(child, CheckBox).Checked = CBool(value)
                ElseIf TypeOf child Is NumericUpDown Then
                    Dim numeric As NumericUpDown = DirectCast(child, NumericUpDown)
                    ' The saved value is clamped into the control's current range, so 150 with a
                    ' Maximum of 100 restores as 100 instead of raising an out-of-range error.
                    numeric.Value = Math.Max(numeric.Minimum, Math.Min(numeric.Maximum, CDec(value)))
                ElseIf TypeOf child Is ComboBox Then
                    DirectCast(child, ComboBox).Text = CStr(value)
                ElseIf TypeOf child Is TextBox Then
                    DirectCast(child, TextBox).Text = CStr(value)
                End If
            End If
            If child.HasChildren Then RestoreChildren(child, gridsOnly)
        Next
    End Sub
End Class
