' A WinForms control that draws the outline of a beam's first cross-section station and shows
' candidate attachment faces as vertical segments, which the user can pick by clicking or by
' pressing the Left and Right arrow keys. SetReference loads an independent JSON round-trip copy
' of the definition and its faces, then selects the first face. SelectFace passes the face's root
' point and outward sign to SetAttachment, which stores them and finds the selected face again by
' coordinate match. All painting and hit-testing go through ModelToClient, which places points
' relative to the stored root, mirrored by the direction, so changing the attachment moves the
' whole drawing.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms
Imports Newtonsoft.Json

Friend Class BridgeEdgeConsoleAttachmentSketch
    Inherits Control
    ''' <summary>
    ''' A copy made by serialising and deserialising, so later changes to the reference's own
    ''' definition do not alter what is drawn here.
    ''' </summary>
    Private definition As BridgeCustomBeamDefinition
    Private facesValue As IReadOnlyList(Of BridgeEdgeConsoleAttachmentFace) = Array.Empty(Of BridgeEdgeConsoleAttachmentFace)()
    Private selectedValue As BridgeEdgeConsoleAttachmentFace
    Private rootYValue As Double
    Private rootZValue As Double
    ''' <summary>
    ''' Multiplies root-relative Y in PlotBounds and ModelToClient, so a negative sign mirrors the
    ''' section horizontally.
    ''' </summary>
    Private directionValue As Integer = 1
    ''' <summary>
    ''' Gates the beam-side rectangle, the root dot, the outward arrow and the face highlight in
    ''' OnPaint.
    ''' </summary>
    Private attachmentValid As Boolean

    Friend Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
        TabStop = True
        BackColor = Color.White
        ' Clicks and key presses both end in SelectFace, so both raise SelectedFaceChanged.
        AddHandler MouseDown, AddressOf PickFace
        AddHandler KeyDown, AddressOf StepFace
    End Sub

    Friend ReadOnly Property Faces As IReadOnlyList(Of BridgeEdgeConsoleAttachmentFace)
        Get
            Return facesValue
        End Get
    End Property

    Friend ReadOnly Property SelectedFace As BridgeEdgeConsoleAttachmentFace
        Get
            Return selectedValue
        End Get
    End Property

    Friend Property AllowFaceSelection As Boolean = True

    Friend Event SelectedFaceChanged As EventHandler

    Friend Sub SetReference(
        ByVal reference As BridgeEdgeConsoleReferenceProfile
    )
        definition = If(
            reference Is Nothing,
            Nothing,
            JsonConvert.DeserializeObject(Of BridgeCustomBeamDefinition)(JsonConvert.SerializeObject(reference.Definition)))
        facesValue = BridgeEdgeConsoleAttachmentFaces.GetAttachmentFaces(reference)
        selectedValue = Nothing
        attachmentValid = False
        rootYValue = 0.0
        rootZValue = 0.0
        directionValue = 1
        ' With no faces, the selection stays Nothing, the attachment stays invalid and no event is
        ' raised.
        If facesValue.Count > 0 Then SelectFace(facesValue(0).Id)
        Invalidate()
    End Sub

    Friend Function SelectFace(
        ByVal id As String
    ) As Boolean
        ' If several faces share an id, the first one wins.
        Dim face = facesValue.FirstOrDefault(Function(value) value.Id = id)
        If face Is Nothing Then Return False
        selectedValue = face
        ' SetAttachment sets selectedValue again from coordinates, so if an earlier face has the
        ' same root and sign, that earlier face ends up selected.
        SetAttachment(face.RootY, face.RootZ, face.OutwardSign, True)
        RaiseEvent SelectedFaceChanged(Me, EventArgs.Empty)
        Return True
    End Function

    ''' <summary>
    ''' Callers may pass any root; selectedValue becomes Nothing when no face matches within 1e-8.
    ''' This method raises no event.
    ''' </summary>
    Friend Sub SetAttachment(
        ByVal rootY As Double,
        ByVal rootZ As Double,
        ByVal direction As Integer,
        ByVal valid As Boolean
    )
        rootYValue = rootY
        rootZValue = rootZ
        directionValue = direction
        attachmentValid = valid
        selectedValue = facesValue.FirstOrDefault(
            Function(face) Math.Abs(face.RootY - rootY) <= 0.00000001 AndAlso
                           Math.Abs(face.RootZ - rootZ) <= 0.00000001 AndAlso
                           face.OutwardSign = direction)
        Invalidate()
    End Sub

    Friend Sub ShowInvalidAttachment()
        attachmentValid = False
        Invalidate()
    End Sub

    ''' <summary>
    ''' Returns {minY, minZ, maxY, maxZ} in root-relative, direction-scaled coordinates, padded to
    ''' leave room for the annotations. Example: outline Y 0..2, Z 0..1, root (0,0), direction 1
    ''' gives span 2 and bounds {-0.44, -0.44, 2.16, 1.5}. Without a definition it falls back to a
    ''' unit box.
    ''' </summary>
    Private Function PlotBounds() As Double()
        If definition Is Nothing OrElse definition.Stations.Count = 0 Then
            Return {0.0, 0.0, 1.0, 1.0}
        End If
        Dim outer = definition.Stations(0).Outer
        Dim yValues = outer.Select(
            Function(point) (point.Y - rootYValue) * directionValue).ToArray()
        Dim zValues = outer.Select(
            Function(point) point.Z - rootZValue).ToArray()
        ' The 0.1 floor keeps a degenerate outline from producing a zero span, which would divide
        ' by zero in ModelToClient.
        Dim span = Math.Max(0.1, Math.Max(
                            yValues.Max() - yValues.Min(),
                            zValues.Max() - zValues.Min()))
        ' The left pad leaves room for the beam-side rectangle, the right minimum of span*0.5
        ' covers the outward arrow, the top pad covers the arrow above the root, and the bottom
        ' pad covers the width dimension.
        Return {
            Math.Min(yValues.Min(), -span * 0.22),
            zValues.Min() - span * 0.22,
            Math.Max(yValues.Max(), span * 0.5) + span * 0.08,
            zValues.Max() + span * 0.25
        }
    End Function

    Friend Function ModelToClient(
        ByVal y As Double,
        ByVal z As Double
    ) As PointF
        Dim bounds = PlotBounds()
        ' A 24 px margin at 96 DPI, scaled up on higher DPI but never below 24.
        Dim margin = 24.0 * Math.Max(1.0, DeviceDpi / 96.0)
        ' Uses one scale for both axes, the smaller fit, so the section keeps its proportions.
        ' Example: a 400x300 client at 96 DPI with bounds 2.6 by 1.94 gives min(352/2.6,
        ' 252/1.94), about 129.9. Max(1.0, ...) keeps the scale positive on a tiny control.
        Dim scale = Math.Min(
            Math.Max(1.0, ClientSize.Width - margin * 2.0) /
            (bounds(2) - bounds(0)),
            Math.Max(1.0, ClientSize.Height - margin * 2.0) /
            (bounds(3) - bounds(1)))
        ' Centres the scaled bounds inside the client area on both axes.
        Dim left = (ClientSize.Width - (bounds(2) - bounds(0)) * scale) / 2.0
        Dim top = (ClientSize.Height - (bounds(3) - bounds(1)) * scale) / 2.0
        ' Screen Y is flipped, so larger Z appears higher, with bounds(3) at the top edge.
        Return New PointF(
            CSng(left + (((y - rootYValue) * directionValue) - bounds(0)) * scale),
            CSng(top + (bounds(3) - (z - rootZValue)) * scale))
    End Function

    Friend Function HitTestFace(
        ByVal point As Point
    ) As BridgeEdgeConsoleAttachmentFace
        If AllowFaceSelection = False Then
            Return Nothing
        End If
        ' Starts at 9 px scaled for DPI and shrinks to each accepted distance, so the nearest face
        ' wins. On an exact tie the later face wins.
        Dim tolerance = 9.0 * Math.Max(1.0, DeviceDpi / 96.0)
        Dim result As BridgeEdgeConsoleAttachmentFace = Nothing
        For Each face In facesValue
            Dim roots = ModelToClient(face.RootY, face.RootZ)
            Dim entityStart = ModelToClient(face.RootY, face.BottomZ)
            ' Each face segment is vertical, because both ends share RootY. The click's Y is
            ' clamped into the segment's screen span, which makes this the distance from the point
            ' to the segment.
            Dim y = Math.Max(
                Math.Min(roots.Y, entityStart.Y),
                Math.Min(Math.Max(roots.Y, entityStart.Y), point.Y))
            Dim distance = Math.Sqrt((point.X - roots.X) ^ 2 +
                                     (point.Y - y) ^ 2)
            If distance <= tolerance Then
                tolerance = distance
                result = face
            End If
        Next
        Return result
    End Function

    Private Sub PickFace(
        ByVal sender As Object,
        ByVal e As MouseEventArgs
    )
        If e.Button <> MouseButtons.Left Then Return
        Dim face = HitTestFace(e.Location)
        ' Focus is taken so that later arrow keys reach StepFace.
        If face IsNot Nothing Then Me.Focus()
        If face IsNot Nothing Then SelectFace(face.Id)
    End Sub

    Protected Overrides Function IsInputKey(
        ByVal keyData As Keys
    ) As Boolean
        ' Without this, Left and Right would be used for focus navigation and would not arrive as
        ' KeyDown.
        Return (keyData And Keys.KeyCode) = Keys.Left OrElse
            (keyData And Keys.KeyCode) = Keys.Right OrElse
            MyBase.IsInputKey(keyData)
    End Function

    Private Sub StepFace(
        ByVal sender As Object,
        ByVal e As KeyEventArgs
    )
        If AllowFaceSelection = False OrElse facesValue.Count = 0 OrElse
           e.KeyCode <> Keys.Left AndAlso e.KeyCode <> Keys.Right Then Return
        ' IndexOf gives -1 when nothing is selected, so Right then moves to index 0.
        Dim index = facesValue.ToList().IndexOf(selectedValue)
        ' VB Mod keeps the dividend's sign, so Count is added before the second Mod to wrap
        ' negatives. Example: 3 faces, index 0, Left gives ((-1 Mod 3) + 3) Mod 3 = 2.
        index = ((index + If(e.KeyCode = Keys.Left, -1, 1)) Mod facesValue.Count +
                 facesValue.Count) Mod facesValue.Count
        SelectFace(facesValue(index).Id)
        e.Handled = True
    End Sub

    Protected Overrides Sub OnPaint(
        ByVal e As PaintEventArgs
    )
        MyBase.OnPaint(e)
        ' Nothing is drawn until a reference with at least one station is set.
        If definition Is Nothing OrElse definition.Stations.Count = 0 Then
            Return
        End If
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim station = definition.Stations(0)
        Dim outer = station.Outer
        Dim bounds = PlotBounds()
        ' Taken from the padded bounds, so it is larger than the outline span used inside
        ' PlotBounds.
        Dim span = Math.Max(bounds(2) - bounds(0), bounds(3) - bounds(1))
        Using outline As New Pen(Color.FromArgb(65, 88, 100), 1.6F)
            Using supporting As New Pen(Color.FromArgb(49, 148, 111), 3.0F)
                Using selected As New Pen(BridgeModernDialogStyle.AccentColor, 5.0F)
                    Using dimension As New Pen(Color.FromArgb(55, 105, 155))
                        Using textBrush As New SolidBrush(BridgeModernDialogStyle.TextColor)
                            Using dimensionBrush As New SolidBrush(Color.FromArgb(55, 105, 155))
                                Using profileBrush As New SolidBrush(Color.FromArgb(232, 237, 243))
                                    Dim root = ModelToClient(rootYValue, rootZValue)
                                    If attachmentValid Then
                                        ' The beam-side block reaches 0.12*span to the side
                                        ' opposite the outward direction and 0.16*span below the
                                        ' root. After mapping, it always sits left of the root on
                                        ' screen.
                                        Dim profileStart = ModelToClient(rootYValue - directionValue * span * 0.12, rootZValue)
                                        Dim profileEnd = ModelToClient(rootYValue, rootZValue - span * 0.16)
                                        e.Graphics.FillRectangle(
                                            profileBrush,
                                            profileStart.X,
                                            root.Y,
                                            Math.Max(1.0F, root.X - profileStart.X),
                                            Math.Max(1.0F, profileEnd.Y - root.Y))
                                        e.Graphics.DrawString(
                                            "Со стороны балки",
                                            Font,
                                            textBrush,
                                            New PointF(8.0F, 6.0F))
                                    End If
                                    ' The outer contour and each hole are drawn as closed loops;
                                    ' the Mod wraps the last point back to the first.
                                    For Each contour In New List(Of List(Of BridgeCustomBeamPoint))(
                                        {outer}).Concat(station.Holes)
                                        For index = 0 To contour.Count - 1
                                            Dim first = contour(index)
                                            Dim second = contour(
                                                (index + 1) Mod contour.Count)
                                            e.Graphics.DrawLine(outline, ModelToClient(first.Y, first.Z), ModelToClient(second.Y, second.Z))
                                        Next
                                    Next
                                    If AllowFaceSelection Then
                                        For Each face In facesValue
                                            ' A face is highlighted only while the attachment is
                                            ' valid and the stored root and sign still match the
                                            ' selected face. This uses a strict < where
                                            ' SetAttachment uses <=.
                                            Dim activeFace = attachmentValid AndAlso
                                                             selectedValue IsNot Nothing AndAlso
                                                             face.Id = selectedValue.Id AndAlso
                                                             Math.Abs(face.RootY - rootYValue) < 0.00000001 AndAlso
                                                             Math.Abs(face.RootZ - rootZValue) < 0.00000001 AndAlso
                                                             face.OutwardSign = directionValue
                                            e.Graphics.DrawLine(
                                                If(activeFace, selected, supporting),
                                                ModelToClient(face.RootY, face.RootZ),
                                                ModelToClient(face.RootY, face.BottomZ))
                                        Next
                                    End If
                                    If attachmentValid Then
                                        e.Graphics.FillEllipse(dimensionBrush, root.X - 4.0F, root.Y - 4.0F, 8.0F, 8.0F)
                                        ' The leader sits 0.12*span above the root. Direction is
                                        ' applied here and again in ModelToClient, so for a sign
                                        ' of ±1 the arrow always points right on screen, which is
                                        ' why the arrowhead offsets are fixed.
                                        Dim leaderZ = rootZValue + span * 0.12
                                        Dim start = ModelToClient(rootYValue, leaderZ)
                                        Dim finish = ModelToClient(rootYValue + directionValue * span * 0.3, leaderZ)
                                        e.Graphics.DrawLine(dimension, start, finish)
                                        e.Graphics.DrawLine(dimension, finish, New PointF(finish.X - 7.0F, finish.Y - 4.0F))
                                        e.Graphics.DrawLine(dimension, finish, New PointF(finish.X - 7.0F, finish.Y + 4.0F))
                                        e.Graphics.DrawString(
                                            "Наружу", Font, dimensionBrush, start.X, start.Y - Font.Height - 2.0F)
                                    End If
                                    ' The overall width dimension is placed 0.08*span below the
                                    ' outline's lowest Z, spanning its full Y extent.
                                    Dim leftY = outer.Min(Function(point) point.Y)
                                    Dim rightY = outer.Max(Function(point) point.Y)
                                    Dim topZ = outer.Min(
                                        Function(point) point.Z) - span * 0.08
                                    Dim leftPoint = ModelToClient(leftY, topZ)
                                    Dim rightPoint = ModelToClient(rightY, topZ)
                                    e.Graphics.DrawLine(dimension, leftPoint, rightPoint)
                                    For Each tick In {leftPoint, rightPoint}
                                        e.Graphics.DrawLine(
                                            dimension,
                                            tick.X,
                                            tick.Y - 4.0F,
                                            tick.X,
                                            tick.Y + 4.0F)
                                    Next
                                    ' The width is multiplied by 1000 and labelled мм, treating
                                    ' model Y as metres. For example, a 0.85 width reads "850 мм"
                                    ' in the current culture.
                                    Dim text = ((rightY - leftY) * 1000.0).ToString(
                                        "0.###", CultureInfo.CurrentCulture) & " мм"
                                    Dim size = e.Graphics.MeasureString(
                                        text, Font)
                                    ' The label is centred under the dimension line using its
                                    ' measured width.
                                    e.Graphics.DrawString(
                                        text,
                                        Font,
                                        dimensionBrush,
                                        (leftPoint.X + rightPoint.X - size.Width) /
                                        2.0F,
                                        leftPoint.Y + 5.0F)
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Sub
End Class
