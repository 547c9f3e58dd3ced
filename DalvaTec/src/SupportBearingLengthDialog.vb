' Two modal editing forms for bridge support bearing blocks. Each keeps its own preview scene, and
' rebuilds it from the current input whenever a control changes. Each form's Paint handler then
' draws the stored scene, or nothing when the last rebuild failed. The first form changes one
' bearing's length and derives a new Y offset from the face chosen to stay fixed. The second edits
' a table of shared blocks, one per row. It can fill sizes or top levels from caller-supplied
' suggestion logic, and before closing with OK it passes the parsed rows to a caller-supplied
' validator.
Imports Topomatic.Cad.Foundation

''' <summary>
''' Редактирует длину подферменника и точку возврата смещения Y.
''' </summary>
Friend NotInheritable Class SupportBearingLengthDialog
    Inherits Form
    Private ReadOnly lengthBox As New TextBox() With {.Name = "BearingLength"}
    Private ReadOnly anchor As New ComboBox() With {.Name = "BearingAnchor", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly status As New Label() With {.Dock = DockStyle.Fill}
    Private ReadOnly sketch As New PictureBox() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    ''' <summary>
    ''' The starting length and offset stay fixed for the dialog's lifetime, so every recomputation
    ''' of OffsetY anchors to them rather than to the previously typed value.
    ''' </summary>
    Private ReadOnly oldLength, oldOffset As Double
    Private ReadOnly beam As SupportBearingBeamEnd
    Private scene As SupportPreviewScene

    Friend ReadOnly Property BearingLength As Double
        Get
            ' Parses the raw text on every read, so it can throw while the box holds unparsable
            ' input.
            Return SupportBearingDialogUi.Number(lengthBox.Text)
        End Get
    End Property

    Friend ReadOnly Property OffsetY As Double
        Get
            ' The combo's selected index is cast straight to SupportBearingLengthAnchor, so the
            ' order of the items added in the constructor must match that enum's value order.
            Return SupportBearingInputGeometry.AnchoredOffsetY(oldLength, BearingLength, oldOffset, beam.BearingAtStart, CType(anchor.SelectedIndex, SupportBearingLengthAnchor))
        End Get
    End Property

    Friend Sub New(length As Double, offset As Double, beamValue As SupportBearingBeamEnd)
        oldLength = length : oldOffset = offset : beam = beamValue : Name = NameOf(SupportBearingLengthDialog)
        Dim layout = SupportBearingDialogUi.Body(Me, "Длина и положение подферменника", New Size(700, 500))
        layout.RowCount = 6
        ' Four fixed rows hold the caption, the length input, the anchor choice and the status
        ' label. The percent row below gives all remaining height to the sketch, and the last
        ' fixed row holds the buttons.
        For Each height As Single In New Single() {38, 42, 42, 55}
            layout.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        Next
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 42F))
        layout.Controls.Add(New Label() With {.Text = If(beam.BearingAtStart, "Начало балки следующего пролёта", "Конец балки предыдущего пролёта") & "; Y вдоль Start → End", .Dock = DockStyle.Fill}, 0, 0)
        lengthBox.Text = SupportBearingDialogUi.Format(length)
        anchor.Items.AddRange({"Сохранять центр", "Сохранять торец к опоре", "Сохранять торец в пролёт"})
        ' Index 0 (keep centre) is the default, so before any change the preview shows no
        ' fixed-face marker.
        anchor.SelectedIndex = 0
        layout.Controls.Add(SupportBearingDialogUi.InputRow("Новая длина L, м", lengthBox), 0, 1)
        layout.Controls.Add(SupportBearingDialogUi.InputRow("При изменении длины", anchor), 0, 2)
        layout.Controls.Add(status, 0, 3)
        layout.Controls.Add(sketch, 0, 4)
        Dim apply As New Button() With {.Text = "Применить", .AutoSize = True}
        layout.Controls.Add(SupportBearingDialogUi.Buttons(Me, apply), 0, 5)
        Controls.Add(layout)
        AddHandler lengthBox.TextChanged, Sub() RefreshSketch()
        AddHandler anchor.SelectedIndexChanged, Sub() RefreshSketch()
        AddHandler sketch.Paint, Sub(sender, e) If scene IsNot Nothing Then scene.Draw(e.Graphics, sketch.ClientRectangle, 1.0R, PointF.Empty)
        AddHandler apply.Click,
        Sub()
            Try
                ' Reading OffsetY parses the length and computes the offset. If either throws, the
                ' message goes to the status label and DialogResult stays unset, so the form
                ' remains open.
                Dim newY = OffsetY
                DialogResult = DialogResult.OK
            Catch ex As Exception
                status.Text = ex.Message
            End Try
        End Sub
        ' Builds the first preview before the form is shown, because the handlers above only fire
        ' on later edits.
        RefreshSketch()
    End Sub

    Private Sub RefreshSketch()
        Try
            Dim newY = OffsetY
            Dim newLength = BearingLength
            ' Unit vector of the beam axis from AxisStart to AxisEnd. Y offsets are measured along
            ' it from the bearing point.
            Dim direction = beam.AxisEnd.Pos - beam.AxisStart.Pos
            direction /= direction.Length
            Dim normal As New Vector2D(-direction.Y, direction.X)
            Dim newCenter = beam.BearingPoint.Pos + direction * newY
            ' The drawn axis extends 1.2 times the larger of the old and new lengths on each side
            ' of the bearing point. For example, an old length of 1.0 and a new length of 1.5 give
            ' 1.8, so the arrow head is 0.162 long and spreads 0.081 to each side.
            Dim scale = Math.Max(oldLength, newLength) * 1.2
            scene = New SupportPreviewScene()
            scene.AddLine((beam.BearingPoint.Pos - direction * scale).X, (beam.BearingPoint.Pos - direction * scale).Y, (beam.BearingPoint.Pos + direction * scale).X, (beam.BearingPoint.Pos + direction * scale).Y, SupportPreviewElementKind.PlacementAxis)
            scene.AddLabel((beam.BearingPoint.Pos + direction * scale).X, (beam.BearingPoint.Pos + direction * scale).Y, "Y: Start → End")
            Dim arrow = scale * 0.09
            Dim ax = beam.BearingPoint.Pos + direction * scale
            Dim head1 = ax - direction * arrow + normal * arrow * 0.5
            Dim head2 = ax - direction * arrow - normal * arrow * 0.5
            scene.AddLine(ax.X, ax.Y, head1.X, head1.Y, SupportPreviewElementKind.SectionCut)
            scene.AddLine(ax.X, ax.Y, head2.X, head2.Y, SupportPreviewElementKind.SectionCut)
            ' The rectangle uses a fixed half-width of 0.2 across the axis, not a real bearing
            ' width, as the status text tells the user.
            Dim p1 = newCenter - direction * newLength / 2 - normal * 0.2
            Dim p2 = newCenter + direction * newLength / 2 - normal * 0.2
            Dim p3 = newCenter + direction * newLength / 2 + normal * 0.2
            Dim p4 = newCenter - direction * newLength / 2 + normal * 0.2
            Dim poly() As Vector2D = {p1, p2, p3, p4}
            For i = 0 To 3
                scene.AddLine(poly(i).X, poly(i).Y, poly((i + 1) Mod 4).X, poly((i + 1) Mod 4).Y, SupportPreviewElementKind.MainBeam)
            Next
            scene.AddLabel(beam.BearingPoint.X, beam.BearingPoint.Y, "Точка опирания")
            ' The face toward the support lies at -L/2 along the axis for a bearing at the beam
            ' start, and at +L/2 at the beam end. For example, a start bearing with L = 1.5 gets
            ' the label at centre - 0.75·direction.
            Dim supportEdge = newCenter + direction * newLength / 2 * (If(beam.BearingAtStart, -1.0R, 1.0R)) + normal * 0.3
            scene.AddLabel(supportEdge.X, supportEdge.Y, "К опоре")
            If anchor.SelectedIndex <> 0 Then
                ' Index 1 keeps the support-side face, so the sign stays as above. Index 2 flips
                ' it to the span-side face.
                Dim edge = newCenter + direction * newLength / 2 * (If(beam.BearingAtStart, -1.0R, 1.0R)) * (If(anchor.SelectedIndex = 1, 1.0R, -1.0R))
                Dim t1 = edge - normal * 0.2
                Dim t2 = edge + normal * 0.2
                scene.AddLine(t1.X, t1.Y, t2.X, t2.Y, SupportPreviewElementKind.SectionCut)
                Dim fixedLabel = edge - normal * 0.32
                scene.AddLabel(fixedLabel.X, fixedLabel.Y, "Закреплённый торец")
            End If
            status.Text = "Смещение Y: " & SupportBearingDialogUi.Format(oldOffset) & " → " & SupportBearingDialogUi.Format(newY) & " м." & Environment.NewLine & "План в направлении реальной балки; ширина на схеме условная."
        Catch ex As Exception
            ' Clearing the scene makes the Paint handler draw nothing while the input is invalid.
            ' Invalidate below runs in both cases.
            scene = Nothing : status.Text = ex.Message
        End Try
        sketch.Invalidate()
    End Sub
End Class

''' <summary>
''' Редактирует один общий подферменник, размещённый над несколькими пролётами.
''' Диалог принимает геометрию и описание ряда как DTO, но не обращается к AutoCAD и runtime-объектам.
''' </summary>
Friend NotInheritable Class SupportSharedBearingDialog
    Inherits Form
    Private ReadOnly grid As New DataGridView() With {.Name = "SharedBearingValues", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly alongBox As New TextBox() With {.Text = "0,15", .Width = 65}
    Private ReadOnly acrossBox As New TextBox() With {.Text = "0,10", .Width = 65}
    Private ReadOnly status As New Label() With {.Dock = DockStyle.Fill}
    Private ReadOnly sketch As New PictureBox() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
    Private ReadOnly seeds() As SubFermenters
    ''' <summary>
    ''' Keyed by row number. Every seed's NumberRow must be present, or the constructor and the
    ''' refresh throw on lookup.
    ''' </summary>
    Private ReadOnly pairs As IReadOnlyDictionary(Of Integer, SupportBearingBeamPair)
    Private ReadOnly capStart, capEnd As Vector2D
    ''' <summary>
    ''' Returns an error message for the edited rows. A null or empty result means the values may be
    ''' applied.
    ''' </summary>
    Private ReadOnly validator As Func(Of SubFermenters(), String)
    ''' <summary>
    ''' Receives the along and across margins in metres and returns a proposal for every row.
    ''' </summary>
    Private ReadOnly suggest As Func(Of Double, Double, SubFermenters())
    Private scene As SupportPreviewScene

    Friend ReadOnly Property Values As SubFermenters()
        Get
            ' Commits any cell still being edited, so its text is included in the values read
            ' below.
            grid.EndEdit()
            ' Each grid row is matched back to its seed through the row number stored in its Tag.
            ' Duplicate row numbers in the seeds make ToDictionary throw.
            Dim source = seeds.ToDictionary(Function(value) value.NumberRow)
            Dim result As New List(Of SubFermenters)()
            For Each row As DataGridViewRow In grid.Rows
                Dim rowNumber As Integer = CInt(row.Tag)
                ' Works on a deep copy, so the seeds keep their original values across repeated
                ' reads. Only the editable columns 1–5 are written back; the beam heights in
                ' columns 6 and 7 are display only.
                Dim value = SupportRackLayoutCalculator.DeepClone(source(rowNumber))
                Dim width = SupportBearingDialogUi.Number(Convert.ToString(row.Cells(1).Value))
                Dim length = SupportBearingDialogUi.Number(Convert.ToString(row.Cells(2).Value))
                If width <= 0 Then Throw New ArgumentException("Ряд " & rowNumber & ": ширина должна быть положительной.")
                If length <= 0 Then Throw New ArgumentException("Ряд " & rowNumber & ": длина должна быть положительной.")
                value.Width = width
                value.Lenght = length
                value.TopElevation = SupportBearingDialogUi.Number(Convert.ToString(row.Cells(3).Value))
                value.OffsetX = SupportBearingDialogUi.Number(Convert.ToString(row.Cells(4).Value))
                value.OffsetY = SupportBearingDialogUi.Number(Convert.ToString(row.Cells(5).Value))
                result.Add(value)
            Next
            Return result.ToArray()
        End Get
    End Property

    Friend Sub New(initialValues() As SubFermenters, pairValues As IReadOnlyDictionary(Of Integer, SupportBearingBeamPair),
                   frameStart As Vector2D, frameEnd As Vector2D, zeroWidening As Boolean, assumedClearances As Boolean,
                   validate As Func(Of SubFermenters(), String), suggestion As Func(Of Double, Double, SubFermenters()))
        ' Deep-copies the input so later edits cannot alter the caller's array.
        seeds = SupportRackLayoutCalculator.DeepClone(initialValues) : pairs = pairValues : capStart = frameStart : capEnd = frameEnd : validator = validate : suggest = suggestion : Name = NameOf(SupportSharedBearingDialog)
        Dim layout = SupportBearingDialogUi.Body(Me, "Общий подферменник на два пролёта", New Size(1020, 730))
        layout.RowCount = 7
        For Each height As Single In New Single() {58, 48, 180, 52} : layout.RowStyles.Add(New RowStyle(SizeType.Absolute, height)) : Next
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44F))
        layout.Controls.Add(New Label() With {.Dock = DockStyle.Fill, .Text = "Ширина вдоль ригеля; длина поперёк. Верх — абсолютная отметка, сохраняется при расчёте." & Environment.NewLine & If(assumedClearances, "Для предложения отметки одна сохранённая высота принята для обоих пролётов.", "Предложение отметки учитывает отдельные исходные высоты обоих пролётов.")}, 0, 0)
        Dim tools As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        tools.Controls.Add(New Label() With {.Text = "Запас вдоль, м", .AutoSize = True})
        tools.Controls.Add(alongBox)
        tools.Controls.Add(New Label() With {.Text = "поперёк, м", .AutoSize = True})
        tools.Controls.Add(acrossBox)
        Dim propose As New Button() With {.Text = "Предложить размеры", .AutoSize = True}
        Dim proposeTop As New Button() With {.Text = "Предложить отметку", .AutoSize = True}
        tools.Controls.Add(propose)
        tools.Controls.Add(proposeTop)
        layout.Controls.Add(tools, 0, 1)
        ' Column names come out as c0…c7 because ColumnCount grows with each added column.
        For Each title In New String() {"Ряд", "Ширина X, м", "Длина Y, м", "Верх, м", "Сдвиг X, м", "Сдвиг Y, м", "Балка N−1, м", "Балка N, м"} : grid.Columns.Add("c" & grid.ColumnCount, title) : Next
        grid.DefaultCellStyle.Format = "0.######" : grid.Columns(0).FillWeight = 45.0F
        ' The row number and the two beam bearing heights are read-only. Values never reads these
        ' columns.
        For Each index In New Integer() {0, 6, 7} : grid.Columns(index).ReadOnly = True : Next
        For Each value In seeds
            ' The row number is stored both as the first cell and as the row Tag. Values and the
            ' refresh rely on the Tag.
            Dim pair = pairs(value.NumberRow), index = grid.Rows.Add(New Object() {value.NumberRow, value.Width, value.Lenght, value.TopElevation, value.OffsetX, value.OffsetY, pair.Previous.BearingPoint.Z, pair.Next.BearingPoint.Z}) : grid.Rows(index).Tag = value.NumberRow
        Next
        layout.Controls.Add(grid, 0, 2) : layout.Controls.Add(status, 0, 3) : layout.Controls.Add(sketch, 0, 4)
        layout.Controls.Add(New Label() With {.Dock = DockStyle.Fill, .Text = "План выбранного ряда: точки N−1 / N и принятый габарит, размеры в мм. Запасы задаёт пользователь; проверяется геометрия."}, 0, 5)
        Dim apply As New Button() With {.Text = If(zeroWidening, "Применить без уширения c, d, g", "Применить общий блок"), .AutoSize = True}
        layout.Controls.Add(SupportBearingDialogUi.Buttons(Me, apply), 0, 6) : Controls.Add(layout)
        AddHandler propose.Click, Sub() Me.Propose(False)
        AddHandler proposeTop.Click, Sub() Me.Propose(True)
        AddHandler grid.SelectionChanged, Sub() RefreshSketch()
        AddHandler grid.CellValueChanged, Sub() RefreshSketch()
        AddHandler sketch.Paint, Sub(sender, e) If scene IsNot Nothing Then scene.Draw(e.Graphics, sketch.ClientRectangle, 1.0R, PointF.Empty)
        AddHandler apply.Click,
        Sub()
            Try
                ' Values itself throws on non-positive or unparsable cells. Both that exception
                ' and a validator message end up in the status label, and the form remains open.
                Dim message = validator(Values)
                If Not String.IsNullOrEmpty(message) Then Throw New InvalidOperationException(message)
                DialogResult = DialogResult.OK
            Catch ex As Exception
                status.Text = ex.Message
            End Try
        End Sub
        RefreshSketch()
    End Sub

    Private Sub Propose(topOnly As Boolean)
        Try
            Dim along = SupportBearingDialogUi.Number(alongBox.Text), across = SupportBearingDialogUi.Number(acrossBox.Text)
            ' The suggestion is only consulted for top levels. Sizes are recomputed per row from
            ' the current offsets below.
            Dim proposed = suggest(along, across)
            Dim proposedBy = proposed.ToDictionary(Function(value) value.NumberRow)
            ' Reading Values first means any invalid row aborts the whole proposal with its
            ' message.
            Dim currentBy = Values.ToDictionary(Function(value) value.NumberRow)
            ' Rows are copied to an array before cell writes. Each write raises CellValueChanged
            ' and so a sketch refresh.
            For Each row As DataGridViewRow In grid.Rows.Cast(Of DataGridViewRow)().ToArray()
                Dim value = currentBy(CInt(row.Tag)), pair = pairs(value.NumberRow)
                If topOnly Then
                    row.Cells(3).Value = proposedBy(value.NumberRow).TopElevation
                Else
                    ' The footprint is sized around both bearing points between the cap frame
                    ' ends. It keeps the row's current offsets and adds the user's margins.
                    Dim solution = SupportBearingInputGeometry.SuggestShared(pair.Previous.BearingPoint, pair.Next.BearingPoint, capStart, capEnd, 0, 0, value.OffsetX, value.OffsetY, along, across)
                    row.Cells(1).Value = solution.Width : row.Cells(2).Value = solution.Lenght
                End If
            Next
            RefreshSketch()
        Catch ex As Exception
            status.Text = ex.Message
        End Try
    End Sub

    Private Sub RefreshSketch()
        Try
            ' With no current cell there is no row to show. The early Return also skips
            ' Invalidate, so the previous drawing stays.
            If grid.CurrentCell Is Nothing Then Return
            Dim rowNumber As Integer = CInt(grid.Rows(grid.CurrentCell.RowIndex).Tag)
            ' Goes through Values, so an invalid cell in any row replaces the sketch with that
            ' row's error.
            Dim value = Values.Single(Function(item) item.NumberRow = rowNumber)
            Dim pair = pairs(rowNumber)
            Dim polygon = SubFermenters.CreateSharedPhysicalFootprint(pair.Previous.BearingPoint.Pos, pair.Next.BearingPoint.Pos, capStart, capEnd, value.Lenght, value.Width, value.OffsetX, value.OffsetY)
            scene = New SupportPreviewScene()
            ' The Mod closes the outline by joining the last vertex back to the first.
            For i = 0 To polygon.Count - 1
                Dim p = polygon(i), n = polygon((i + 1) Mod polygon.Count)
                scene.AddLine(p.X, p.Y, n.X, n.Y, SupportPreviewElementKind.MainBeam)
            Next
            ' Dimension labels are in millimetres. Width is put on the first edge and length on
            ' the second, following the vertex order the footprint returns.
            scene.AddDimension(polygon(0).X, polygon(0).Y, polygon(1).X, polygon(1).Y, value.Width * 1000.0R, value.NumberSubPillar)
            scene.AddDimension(polygon(1).X, polygon(1).Y, polygon(2).X, polygon(2).Y, value.Lenght * 1000.0R, value.NumberSubPillar)
            ' Cross half-size is 3.5% of the smaller block dimension. For example, width 0.6 and
            ' length 1.2 give 0.021.
            Dim bearingSize = Math.Min(value.Width, value.Lenght) * 0.035 : Dim labelIndex = 0
            For Each item In {pair.Previous.BearingPoint, pair.Next.BearingPoint}
                scene.AddLine(item.X - bearingSize, item.Y, item.X + bearingSize, item.Y, SupportPreviewElementKind.SectionCut)
                scene.AddLine(item.X, item.Y - bearingSize, item.X, item.Y + bearingSize, SupportPreviewElementKind.SectionCut)
                scene.AddLabel(item.X, item.Y, If(labelIndex = 0, "N−1: ", "N: ") & "Z=" & item.Z.ToString("0.######", Globalization.CultureInfo.CurrentCulture))
                labelIndex += 1
            Next
            status.Text = "Ряд " & value.NumberRow & ": верх " & SupportBearingDialogUi.Format(value.TopElevation) & " м. Габарит содержит обе точки; поверхность ригеля проверяется при применении."
        Catch ex As Exception
            scene = Nothing : status.Text = ex.Message
        End Try
        sketch.Invalidate()
    End Sub
End Class
