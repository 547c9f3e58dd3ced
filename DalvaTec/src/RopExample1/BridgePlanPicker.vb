Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg.Entities

Namespace RopExample1
    ''' <summary>
    ''' Picks on the plan for the commands: a point (left click or coordinates typed into the view),
    ''' a closed polyline under the cursor, or a contour drawn point by point. Esc cancels. The pick
    ''' waits in a message loop, so the command stays on the stack like a modal dialog.
    ''' </summary>
    Friend NotInheritable Class BridgePlanPicker

        Private Sub New()
        End Sub

        ''' <summary>The picked plan point, or Nothing when the user pressed Esc or the view closed.</summary>
        Friend Shared Function PickPoint(view As CadView, prompt As String) As Vector2D?
            If view Is Nothing OrElse view.IsDisposed Then Return Nothing
            Dim result As Vector2D? = Nothing
            Dim finished = False
            Dim tip As New ToolTip()
            Dim downHandler As MouseEventHandler =
                Sub(sender, e)
                    If e.Button <> MouseButtons.Left Then Return
                    result = view.UnProjectPoint(e.Location).Pos
                    finished = True
                End Sub
            Dim keyHandler As KeyEventHandler =
                Sub(sender, e)
                    If e.KeyCode = Keys.Escape Then finished = True
                End Sub
            Dim form = view.FindForm()
            AddHandler view.MouseDown, downHandler
            AddHandler view.KeyDown, keyHandler
            Dim previousCursor = view.CursorType
            Try
                view.CursorType = CursorView.Cross
                If form IsNot Nothing Then form.Activate()
                view.Focus()
                tip.Show(If(prompt, "Укажите точку") & " (Esc — отмена)", view, 8, 8)
                Do While Not finished AndAlso Not view.IsDisposed
                    Application.DoEvents()
                    Threading.Thread.Sleep(15)
                Loop
            Finally
                RemoveHandler view.MouseDown, downHandler
                RemoveHandler view.KeyDown, keyHandler
                If Not view.IsDisposed Then
                    view.CursorType = previousCursor
                    tip.Hide(view)
                End If
                tip.Dispose()
            End Try
            Return result
        End Function

        ''' <summary>The closed polyline nearest to a picked point, or Nothing.</summary>
        Friend Shared Function PickClosedPolyline(view As CadView, prompt As String) As DwgPolyline
            Do
                Dim point = PickPoint(view, prompt)
                If Not point.HasValue Then Return Nothing
                Dim hits = view.SelectionSet.GetObjectsAtPoint(New Vector3D(point.Value.X, point.Value.Y, 0.0),
                                                                Function(item) IsClosedPolyline(item), 0)
                Dim found = hits.Select(Function(item) TryCast(item.Value, DwgPolyline)).FirstOrDefault(Function(item) item IsNot Nothing)
                If found IsNot Nothing Then Return found
                MessageBox.Show(view.FindForm(), "В этой точке нет замкнутой полилинии.", "Выбор контура", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Loop
        End Function

        ''' <summary>Points picked one by one until Esc; Nothing when fewer than three were given.</summary>
        Friend Shared Function DrawContour(view As CadView, prompt As String) As List(Of Vector2D)
            Dim points As New List(Of Vector2D)()
            Do
                Dim point = PickPoint(view, prompt & " — точка " & (points.Count + 1).ToString() & (If(points.Count >= 3, ", Esc — завершить", String.Empty)))
                If Not point.HasValue Then Exit Do
                points.Add(point.Value)
            Loop
            If points.Count < 3 Then Return Nothing
            Return points
        End Function

        Private Shared Function IsClosedPolyline(item As Object) As Boolean
            Dim polyline = TryCast(item, DwgPolyline)
            Return polyline IsNot Nothing AndAlso polyline.Closed AndAlso polyline.Count >= 3
        End Function

    End Class
End Namespace
