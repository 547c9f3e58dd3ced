' Shows one of three plan grips for a stair of an existing detailed cone: the upper point, which
' moves; the lower point, which changes the length; or a direction point, which rotates. While the
' user drags, OnDynamicRender uses NormalizeDynamicPosition to constrain the preview and draws a
' guide line and a caption. On release, OnMove packs the drop point, the identifiers and the
' endpoints captured at construction into a BridgeConeStairPlanHandleRequest and passes it to
' BridgeConeStairPlanHandleRequestBroker.Queue.
Option Strict On
Option Explicit On
Option Infer On

Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg

''' <summary>Ручка лестницы существующего детального конуса моста в плане.</summary>
Friend NotInheritable Class BridgeConeStairPlanGrip
    Inherits Grip

    ''' <summary>
    ''' This overload passes no finished crest, so an Upper grip built this way always follows the
    ''' cursor freely: its crest array is empty and never reaches two points.
    ''' </summary>
    Friend Sub New(
        view As CadView,
        drawing As Drawing,
        bridgeId As String,
        coneId As String,
        locator As BridgeConePlanStairLocator,
        kind As BridgeConeStairPlanHandleKind,
        sourceFingerprint As String)
        Me.New(view, drawing, bridgeId, coneId, locator, kind, sourceFingerprint, Nothing)
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the locator's stair id, upper and lower points and anchor mode, so every
    ''' drag is measured against these originals. Identifiers are not checked here; blank ones make
    ''' the request constructor throw in OnMove.
    ''' </summary>
    Friend Sub New(
        view As CadView,
        drawing As Drawing,
        bridgeId As String,
        coneId As String,
        locator As BridgeConePlanStairLocator,
        kind As BridgeConeStairPlanHandleKind,
        sourceFingerprint As String,
        worldFinishedCrest As IEnumerable(Of Vector2D))
        MyBase.New(view)
        If drawing Is Nothing Then
            Throw New ArgumentNullException(NameOf(drawing))
        End If
        If locator Is Nothing Then
            Throw New ArgumentNullException(NameOf(locator))
        End If
        Me._drawing = drawing
        Me._bridgeId = bridgeId
        Me._coneId = coneId
        Me._stairId = locator.StairId
        Me._kind = kind
        Me._sourceFingerprint = sourceFingerprint
        Me._originalUpper = locator.WorldUpper
        Me._originalLower = locator.WorldLower
        Me._anchorMode = locator.AnchorMode
        ' The crest is copied into an array once, and a null sequence becomes an empty array, so
        ' the later Length check needs no null test.
        Me._worldFinishedCrest = If(worldFinishedCrest Is Nothing, Array.Empty(Of Vector2D)(), worldFinishedCrest.ToArray())

        Dim gripLocation As Vector2D
        ' The kind sets the grip's position, type and captions. Upper sits at the original upper
        ' point, LowerExtent at the original lower point, and Direction at the point
        ' DirectionHandlePoint derives from both, with Rotation set to the current upper-to-lower
        ' angle. Any other kind throws.
        Select Case kind
            Case BridgeConeStairPlanHandleKind.Upper
                gripLocation = Me._originalUpper
                Me.GripType = GripType.Move
                Me.Caption = New KeyValuePair(Of String, String)(
                    "Переместить верх лестницы", "Перемещение верха лестницы")
            Case BridgeConeStairPlanHandleKind.LowerExtent
                gripLocation = Me._originalLower
                Me.GripType = GripType.Extent
                Me.Caption = New KeyValuePair(Of String, String)(
                    "Изменить длину лестницы", "Изменение длины лестницы")
            Case BridgeConeStairPlanHandleKind.Direction
                Dim directionPoint = BridgeConeStairHandleGeometry.DirectionHandlePoint(
                    ToDesignPoint(Me._originalUpper), ToDesignPoint(Me._originalLower))
                gripLocation = New Vector2D(directionPoint.X, directionPoint.Y)
                Me.GripType = GripType.Rotate
                Me.Rotation = BridgeConeStairHandleGeometry.DirectionRadians(
                    ToDesignPoint(Me._originalUpper), ToDesignPoint(Me._originalLower))
                Me.Caption = New KeyValuePair(Of String, String)(
                    "Повернуть лестницу", "Изменение направления лестницы")
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select
        ' Every grip lies in the plan, so Z is fixed at zero.
        Me.Location = New Vector3D(gripLocation.X, gripLocation.Y, 0.0R)
        Me.GripAction = GripAction.Relative
    End Sub

    ''' <summary>
    ''' The request carries the raw vertex, not the constrained preview position, together with the
    ''' original upper and lower points.
    ''' </summary>
    Public Overrides Sub OnMove([vertex] As Vector3D)
        MyBase.OnMove([vertex])
        Dim request As New BridgeConeStairPlanHandleRequest(
            Me._drawing,
            Me._bridgeId,
            Me._coneId,
            Me._stairId,
            Me._kind,
            New Vector2D([vertex].X, [vertex].Y),
            Me._sourceFingerprint,
            Me._originalUpper,
            Me._originalLower)
        ' When the broker refuses because a request for this drawing is still pending, nothing is
        ' posted, so the view is unlocked and repainted here instead.
        If Not BridgeConeStairPlanHandleRequestBroker.Queue(Me.CadView, request) Then
            Me.CadView.Unlock()
            Me.CadView.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The base grip is drawn at the constrained position rather than at the cursor, so the preview
    ''' shows where the handle may actually go. Both ends of the guide line are projected to screen
    ''' coordinates before drawing.
    ''' </summary>
    Public Overrides Sub OnDynamicRender(dc As DeviceContext, position As Vector3D)
        Dim dynamicPosition = NormalizeDynamicPosition(position)
        MyBase.OnDynamicRender(dc, dynamicPosition)
        If dc Is Nothing Then
            Return
        End If
        Dim sourcePoint = dc.gProject(New Vector3D(Me._originalUpper.X, Me._originalUpper.Y, 0.0R)).Pos
        Dim handlePoint = dc.gProject(dynamicPosition).Pos
        dc.Reset()
        Dim graphics = dc.Graphics
        Dim restoreColor = graphics.Color
        Dim restoreThickness = graphics.Thickness
        Dim font = New Font("Segoe UI", 11.0F, FontStyle.Regular, GraphicsUnit.Pixel)
        graphics.BeginGraphics()
        Try
            ' Upper draws only the caption. Direction draws a green line and LowerExtent an orange
            ' one, each from the original upper point to the handle.
            If Me._kind <> BridgeConeStairPlanHandleKind.Upper Then
                graphics.Color = If(Me._kind = BridgeConeStairPlanHandleKind.Direction,
                    Color.FromArgb(34, 197, 94),
                    Color.FromArgb(249, 115, 22))
                graphics.Thickness = 2.0F
                graphics.DrawLine(sourcePoint.PointF, handlePoint.PointF)
            End If
            graphics.Color = Color.White
            ' The caption sits 10 screen units right of and 8 below the projected handle.
            graphics.DrawString(DynamicCaption(), font,
                CSng(handlePoint.X + 10.0R), CSng(handlePoint.Y + 8.0R))
        Finally
            ' The font is created for each frame and disposed here. The graphics colour and
            ' thickness are restored even if drawing throws, so the state set before this render
            ' is kept.
            font.Dispose()
            graphics.Color = restoreColor
            graphics.Thickness = restoreThickness
            graphics.EndGraphics()
        End Try
    End Sub

    ''' <summary>
    ''' Maps the cursor to the position the handle may take for the current kind. Every known kind
    ''' returns Z zero; an unknown kind passes the position through unchanged.
    ''' </summary>
    Private Function NormalizeDynamicPosition(position As Vector3D) As Vector3D
        Dim candidate = New BridgeConeDesignPoint(position.X, position.Y, 0.0R)
        Select Case Me._kind
            Case BridgeConeStairPlanHandleKind.Upper
                ' The upper point is pulled onto the crest polyline only with CrestStatic
                ' anchoring and at least two crest points; otherwise it follows the cursor.
                If Me._anchorMode.HasValue AndAlso Me._anchorMode.Value = BridgeConeStairAnchorMode.CrestStatic AndAlso
                   Me._worldFinishedCrest.Length >= 2 Then
                    Dim projected = BridgeConeStairHandleGeometry.ProjectToPolyline(
                        candidate, Me._worldFinishedCrest.Select(AddressOf ToDesignPoint))
                    Return New Vector3D(projected.X, projected.Y, 0.0R)
                End If
                Return New Vector3D(position.X, position.Y, 0.0R)
            Case BridgeConeStairPlanHandleKind.LowerExtent
                Dim endpoint As BridgeConeDesignPoint
                Dim coordinate As Double
                ' The lower point is held on the ray from the original upper point through the
                ' original lower point. If that projection fails, the preview keeps the original
                ' lower point.
                If BridgeConeStairHandleGeometry.TryProjectForwardRay(
                    ToDesignPoint(Me._originalUpper), ToDesignPoint(Me._originalLower),
                    candidate, endpoint, coordinate) Then
                    Return New Vector3D(endpoint.X, endpoint.Y, 0.0R)
                End If
                Return New Vector3D(Me._originalLower.X, Me._originalLower.Y, 0.0R)
            Case BridgeConeStairPlanHandleKind.Direction
                Dim upper = ToDesignPoint(Me._originalUpper)
                Dim radians As Double
                ' If DirectionRadians rejects the cursor point with InvalidDataException, the
                ' original angle is used instead.
                Try
                    radians = BridgeConeStairHandleGeometry.DirectionRadians(
                        upper, New BridgeConeDesignPoint(position.X, position.Y, 0.0R))
                Catch ex As IO.InvalidDataException
                    radians = BridgeConeStairHandleGeometry.DirectionRadians(upper, ToDesignPoint(Me._originalLower))
                End Try
                ' The length is held fixed and only the angle changes. For example, with upper
                ' (10, 5), a length of 4 and an angle of pi/2, the new lower point is (10 + 0, 5 +
                ' 4) = (10, 9).
                Dim length = BridgeConeStairHandleGeometry.DirectionLength(
                    upper, ToDesignPoint(Me._originalLower))
                Dim lower = New BridgeConeDesignPoint(
                    Me._originalUpper.X + Math.Cos(radians) * length,
                    Me._originalUpper.Y + Math.Sin(radians) * length,
                    0.0R)
                Dim directionPoint = BridgeConeStairHandleGeometry.DirectionHandlePoint(upper, lower)
                ' Rendering also sets Rotation here, which keeps the rotate grip's orientation in
                ' step with the previewed angle.
                Me.Rotation = radians
                Return New Vector3D(directionPoint.X, directionPoint.Y, 0.0R)
            Case Else
                Return position
        End Select
    End Function

    ''' <summary>
    ''' Returns the same text as the second caption value set in the constructor for each kind.
    ''' </summary>
    Private Function DynamicCaption() As String
        Select Case Me._kind
            Case BridgeConeStairPlanHandleKind.Upper
                Return "Перемещение верха лестницы"
            Case BridgeConeStairPlanHandleKind.LowerExtent
                Return "Изменение длины лестницы"
            Case BridgeConeStairPlanHandleKind.Direction
                Return "Изменение направления лестницы"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Turns a plan point into a design point at elevation zero.
    ''' </summary>
    Private Shared Function ToDesignPoint(value As Vector2D) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(value.X, value.Y, 0.0R)
    End Function

    Private ReadOnly _drawing As Drawing
    Private ReadOnly _bridgeId As String
    Private ReadOnly _coneId As String
    Private ReadOnly _stairId As String
    Private ReadOnly _kind As BridgeConeStairPlanHandleKind
    Private ReadOnly _sourceFingerprint As String
    Private ReadOnly _originalUpper As Vector2D
    Private ReadOnly _originalLower As Vector2D
    ''' <summary>
    ''' Nothing when the locator gives no anchor mode, which NormalizeDynamicPosition treats like
    ''' any mode other than CrestStatic.
    ''' </summary>
    Private ReadOnly _anchorMode As BridgeConeStairAnchorMode?
    Private ReadOnly _worldFinishedCrest As Vector2D()
End Class
