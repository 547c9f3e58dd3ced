' Draws a rounded badge in a CAD view showing a gap in millimetres for one side of one bridge
' support. A click on the badge, or its edit menu item, queues an edit request carrying the
' drawing, bridge id, support number and side. A grip is hit only at its single location, so the
' owner grip yields a grid of invisible proxy grips spread over the badge's screen area. Each
' proxy sends click, highlight and menu events back to its owner. The badge text sets both the
' painted width and how far the proxy grid spreads.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Controls
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeSupportGapGrip
    Inherits Grip

    ''' <summary>
    ''' Badge height in screen pixels; the width comes from the text instead.
    ''' </summary>
    Private Const BadgeHeight As Single = 20.0F

    Private ReadOnly _drawing As Drawing
    Private ReadOnly _bridgeId As String
    Private ReadOnly _supportNumber As Integer
    Private ReadOnly _side As BridgeSupportGapSide
    Private ReadOnly _millimeters As Double

    Friend Sub New(view As CadView,
                   drawing As Drawing,
                   bridgeId As String,
                   supportNumber As Integer,
                   side As BridgeSupportGapSide,
                   locationValue As Vector3D,
                   millimeters As Double)
        MyBase.New(view)

        _drawing = drawing
        _bridgeId = bridgeId
        _supportNumber = supportNumber
        _side = side
        _millimeters = millimeters

        Location = locationValue
        GripType = global.Topomatic.Cad.View.GripType.Move
    End Sub

    Public Overrides Sub OnPaint(e As PaintGripEventArgs)
        ' Nothing is drawn when there is no device context or the context does not contain the
        ' grip location.
        If e Is Nothing OrElse e.DeviceContext Is Nothing OrElse Not e.DeviceContext.gContains(Location) Then
            Return
        End If

        Dim screenPosition = e.DeviceContext.gProject(Location).Pos
        PaintBadge(e.DeviceContext, e.DeviceContext.Graphics, screenPosition, e.State)
    End Sub

    Private Sub PaintBadge(dc As DeviceContext, graphics As IGraphics, position As Vector2D, state As GripState)
        dc.Reset()

        Dim width = BadgeWidth()
        ' The rectangle is centred on the projected screen point, so the grip location marks the
        ' badge's middle.
        Dim rect As New System.Drawing.RectangleF(CSng(position.X) - width / 2.0F,
                                                  CSng(position.Y) - BadgeHeight / 2.0F,
                                                  width,
                                                  BadgeHeight)
        ' Colour and thickness are saved here and restored in Finally, so later drawing on the
        ' same graphics object does not inherit the badge's settings.
        Dim previousColor = graphics.Color
        Dim previousThickness = graphics.Thickness
        Dim badgeFont As New System.Drawing.Font("Segoe UI", 10.0F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel)

        graphics.BeginGraphics()
        Try
            ' Any state other than Normal, such as the Selected state used by PaintHighlighted,
            ' gets the alternative colours and a 1.8 border instead of 1.0.
            Dim active = state <> GripState.Normal
            BridgeGripOverlayGraphics.DrawRoundedRectangle(graphics,
                                                           rect,
                                                           3.0F,
                                                           If(active, System.Drawing.Color.FromArgb(102, 14, 165, 233), System.Drawing.Color.FromArgb(102, 37, 99, 235)),
                                                           If(active, System.Drawing.Color.FromArgb(224, 242, 254), System.Drawing.Color.FromArgb(147, 197, 253)),
                                                           If(active, 1.8F, 1.0F))
            graphics.Color = System.Drawing.Color.White
            graphics.DrawString(BadgeText(), badgeFont, rect.X + 5.0F, rect.Y + 3.0F)
        Finally
            badgeFont.Dispose()
            graphics.Color = previousColor
            graphics.Thickness = previousThickness
            graphics.EndGraphics()
        End Try
    End Sub

    Private Function BadgeText() As String
        ' Shows one letter for the Left side and another for any other side. The value uses the
        ' current culture with up to three decimals and no trailing zeros: 12.5 gives "12.5", or
        ' "12,5" where the culture uses a comma, and 3 gives "3".
        Return If(_side = BridgeSupportGapSide.Left, "Л", "П") & " " &
               _millimeters.ToString("0.###", System.Globalization.CultureInfo.CurrentCulture) & " мм"
    End Function

    Private Function BadgeWidth() As Single
        ' Allows 6.8 pixels per character plus 10 of padding, never less than 48. For example, "Л
        ' 12.5 мм" has 9 characters, giving 71.2.
        Return CSng(Math.Max(48.0, (BadgeText().Length * 6.8) + 10.0))
    End Function

    Public Overrides Function OnClick(e As EventArgs) As Boolean
        QueueEdit()
        Return True
    End Function

    Public Overrides Sub OnCreateMenu(e As CreateMenuEventArgs)
        If e Is Nothing Then
            Return
        End If

        ' The first menu item repeats the badge text, and its action does nothing.
        e.Root.Add(BadgeText(), AddressOf IgnoreMenuAction, Nothing, False, False)
        e.Root.Add("Изменить зазор…", AddressOf EditMenuAction)
    End Sub

    Friend Sub PaintHighlighted(e As PaintGripEventArgs)
        ' Repaints the owner's badge in the Selected state; proxies call this when they are
        ' highlighted.
        OnPaint(New PaintGripEventArgs(e.DeviceContext, global.Topomatic.Cad.View.GripState.Selected, e.ScreenRotation))
    End Sub

    Friend Sub CreateMenu(e As CreateMenuEventArgs)
        OnCreateMenu(e)
    End Sub

    Private Sub EditMenuAction(sender As Object, e As MenuActionEventArgs)
        QueueEdit()
    End Sub

    Private Sub QueueEdit()
        BridgeSupportGapRequestBroker.Queue(CadView, _drawing, _bridgeId, _supportNumber, _side)
    End Sub

    Private Sub IgnoreMenuAction(sender As Object, e As MenuActionEventArgs)

    End Sub

    Friend Iterator Function CreateHitProxies() As IEnumerable(Of IGrip)
        ' With a width of 71.2, halfWidth is 36, so x runs -36, -29 … 34 (11 columns) and y takes
        ' -7, 0 and 7, giving 33 proxies. The point (0,0) is skipped because the owner grip
        ' already sits there.
        Dim halfWidth As Integer = CInt(Math.Ceiling(BadgeWidth() / 2.0F))
        For x As Integer = -halfWidth To halfWidth Step 7
            For y As Integer = -7 To 7 Step 7
                If x = 0 AndAlso y = 0 Then
                    Continue For
                End If
                Yield New BridgeSupportGapHitProxy(Me, CadView, New System.Drawing.Point(x, y))
            Next
        Next
    End Function
End Class

Friend NotInheritable Class BridgeSupportGapHitProxy
    Implements IGrip

    Private ReadOnly _owner As BridgeSupportGapGrip
    Private ReadOnly _view As CadView
    Private ReadOnly _offset As System.Drawing.Point

    Friend Sub New(owner As BridgeSupportGapGrip, view As CadView, offset As System.Drawing.Point)
        _owner = owner
        _view = view
        _offset = offset
    End Sub

    Public Function GetLocation(view As CadView) As Vector3D Implements IGrip.GetLocation
        ' Recomputed on every call from the owner's location and the stored view's projection, so
        ' the proxy keeps the same pixel offset after panning or zooming.
        Dim screen = _view.ProjectPoint(_owner.Location)
        screen.X += _offset.X
        screen.Y += _offset.Y
        Return _view.UnProjectPoint(screen)
    End Function

    ''' <summary>
    ''' Proxies draw nothing, so only the owner's badge is visible.
    ''' </summary>
    Public Sub OnPaint(e As PaintGripEventArgs) Implements IGrip.OnPaint
    End Sub

    Public Function OnClick(e As EventArgs) As Boolean Implements IGrip.OnClick
        Return _owner.OnClick(e)
    End Function

    Public Sub OnHighlight(e As PaintGripEventArgs) Implements IGrip.OnHighlight
        _owner.PaintHighlighted(e)
    End Sub

    Public Sub OnCreateMenu(e As CreateMenuEventArgs) Implements IGrip.OnCreateMenu
        _owner.CreateMenu(e)
    End Sub
End Class
