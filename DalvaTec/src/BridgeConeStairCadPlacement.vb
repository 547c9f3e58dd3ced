' Turns handle drags and placement points in plan into new stair design parameters. Each method
' clones the input through a JSON round trip and changes only a few profile fields: anchor or
' crest station, azimuth, end mode and run length. It returns the clone and leaves the caller's
' object as it was. Apply is the placement path: it moves the upper handle and, for a free-point
' anchor, derives direction and length from a second point, then runs
' BridgeConeStairGeometry.Validate. The per-handle Move methods do not validate the result. Bad
' inputs raise InvalidDataException with a user-facing message, or ArgumentNullException for
' missing objects.
Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Применяет ручки лестницы к параметрам лестницы и выполняет финальную проверку результата.
''' </summary>
Friend NotInheritable Class BridgeConeStairCadPlacement
    ''' <summary>
    ''' Smallest plan offset accepted between the anchor and a dragged point; anything closer is
    ''' treated as the same point.
    ''' </summary>
    Private Const Tolerance As Double = 0.00000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' secondLocal is read only when the anchor mode is FreePoint; in other anchor modes it is
    ''' ignored even when supplied.
    ''' </summary>
    Friend Shared Function Apply(source As BridgeConeStairDesignParameters,
                                 geometry As BridgeConeDesignGeometryResult,
                                 firstLocal As BridgeConeDesignPoint,
                                 secondLocal As BridgeConeDesignPoint?) As BridgeConeStairDesignParameters
        ' Сначала переносим начало лестницы, затем для свободного начала задаём вторую точку.
        Dim result = MoveUpperHandle(source, geometry, firstLocal)
        If result.DesignedProfile.AnchorMode = BridgeConeStairAnchorMode.FreePoint Then
            If Not secondLocal.HasValue Then
                Throw New InvalidDataException("Для свободного начала укажите вторую точку лестницы.")
            End If
            ' firstLocal is passed directly because in FreePoint mode MoveUpperHandle has just
            ' stored exactly these X and Y as the anchor.
            result = MoveLowerFromAnchor(result, firstLocal.X, firstLocal.Y, secondLocal.Value)
        End If
        ' Only this entry point runs the full stair validation; the single-handle methods leave
        ' that to their callers.
        BridgeConeStairGeometry.Validate(result)
        Return result
    End Function

    ''' <summary>
    ''' Requires geometry only in FinishedSideCrest mode; in other anchor modes geometry may be
    ''' Nothing and the point's X and Y become the anchor directly.
    ''' </summary>
    Friend Shared Function MoveUpperHandle(source As BridgeConeStairDesignParameters,
                                           geometry As BridgeConeDesignGeometryResult,
                                           pointValue As BridgeConeDesignPoint) As BridgeConeStairDesignParameters
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If
        RequireFinitePlanPoint(pointValue, "Начальная точка лестницы")
        Dim result As BridgeConeStairDesignParameters = CloneStair(source)
        If result.DesignedProfile Is Nothing Then
            Throw New InvalidDataException("Проектный профиль лестницы не задан.")
        End If
        ' In crest mode the anchor is kept as a station along the finished crest, so AnchorX and
        ' AnchorY are left untouched.
        If result.DesignedProfile.AnchorMode = BridgeConeStairAnchorMode.FinishedSideCrest Then
            If geometry Is Nothing Then
                Throw New ArgumentNullException(NameOf(geometry))
            End If
            ' Удерживаем начало лестницы на ближайшей точке готовой бровки.
            result.DesignedProfile.CrestStation = BridgeConeStairResolver.ProjectToFinishedCrest(geometry, pointValue)
        Else
            result.DesignedProfile.AnchorX = pointValue.X
            result.DesignedProfile.AnchorY = pointValue.Y
        End If
        Return result
    End Function

    ''' <summary>
    ''' Uses the resolved anchor rather than the stored AnchorX and AnchorY, so it also works when
    ''' the anchor is derived from a crest station.
    ''' </summary>
    Friend Shared Function MoveLowerHandle(source As BridgeConeStairDesignParameters,
                                           resolved As BridgeConeStairResolvedProfile,
                                           pointValue As BridgeConeDesignPoint) As BridgeConeStairDesignParameters
        If resolved Is Nothing Then
            Throw New ArgumentNullException(NameOf(resolved))
        End If
        Return MoveLowerFromAnchor(source, resolved.Anchor.X, resolved.Anchor.Y, pointValue)
    End Function

    ''' <summary>
    ''' Changes only the direction. RunLength and EndMode are kept, so the stair keeps its length
    ''' and rotates about the resolved anchor.
    ''' </summary>
    Friend Shared Function MoveDirectionHandle(source As BridgeConeStairDesignParameters,
                                               resolved As BridgeConeStairResolvedProfile,
                                               pointValue As BridgeConeDesignPoint) As BridgeConeStairDesignParameters
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If
        If resolved Is Nothing Then
            Throw New ArgumentNullException(NameOf(resolved))
        End If
        RequireFinitePlanPoint(pointValue, "Точка направления лестницы")
        If Not IsFinite(resolved.Anchor.X) OrElse Not IsFinite(resolved.Anchor.Y) Then
            Throw New InvalidDataException("Начальная точка лестницы содержит недопустимые координаты.")
        End If
        Dim dx As Double = pointValue.X - resolved.Anchor.X
        Dim dy As Double = pointValue.Y - resolved.Anchor.Y
        If Not IsFinite(dx) OrElse Not IsFinite(dy) Then
            Throw New InvalidDataException("Направление лестницы выходит за допустимый диапазон.")
        End If
        ' Atan2(0, 0) returns 0, which would silently point the stair along +X, so a point within
        ' Tolerance of the anchor on both axes is refused.
        If Math.Max(Math.Abs(dx), Math.Abs(dy)) <= Tolerance Then
            Throw New InvalidDataException("Точка направления должна отличаться от начала лестницы.")
        End If
        ' Перетаскивание второй ручки задаёт направление по азимуту и не меняет опорную точку начала.
        Dim result As BridgeConeStairDesignParameters = CloneStair(source)
        If result.DesignedProfile Is Nothing Then
            Throw New InvalidDataException("Проектный профиль лестницы не задан.")
        End If
        result.DesignedProfile.DirectionMode = BridgeConeStairDirectionMode.PlanAzimuth
        ' The azimuth is measured counterclockwise from the +X axis and normalized to [0, 360).
        ' For example, anchor (10, 10) and point (10, 5) give Atan2(-5, 0) = -90°, stored as 270°.
        result.DesignedProfile.PlanAzimuthDegrees = Math.Atan2(dy, dx) * 180.0R / Math.PI
        If result.DesignedProfile.PlanAzimuthDegrees < 0R Then
            result.DesignedProfile.PlanAzimuthDegrees += 360.0R
        End If
        Return result
    End Function

    ''' <summary>
    ''' The forward ray runs from the resolved anchor along the resolved direction. The cursor's
    ''' projection onto it becomes RunLength, so a sideways drag changes only the length, never the
    ''' direction.
    ''' </summary>
    Friend Shared Function MoveLowerExtentHandle(source As BridgeConeStairDesignParameters,
                                                 resolved As BridgeConeStairResolvedProfile,
                                                 pointValue As BridgeConeDesignPoint) As BridgeConeStairDesignParameters
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If
        If resolved Is Nothing Then
            Throw New ArgumentNullException(NameOf(resolved))
        End If
        RequireFinitePlanPoint(pointValue, "Конечная точка лестницы")
        ' Second ray point is the anchor offset by the resolved direction vector; its magnitude
        ' does not matter because TryProjectForwardRay normalizes it.
        Dim anchor As New BridgeConeDesignPoint(resolved.Anchor.X + resolved.DirectionX,
                                                resolved.Anchor.Y + resolved.DirectionY,
                                                resolved.Anchor.Z)
        Dim projected As New BridgeConeDesignPoint()
        Dim station As Double = 0.0R
        ' Fails when the cursor projects at or behind the anchor, for example anchor (0, 0),
        ' direction (1, 0), cursor (-2, 3) gives station -2.
        If Not BridgeConeStairHandleGeometry.TryProjectForwardRay(resolved.Anchor, anchor, pointValue,
                                                                  projected,
                                                                  station) Then
            Throw New InvalidDataException("Конечная точка должна находиться впереди начала лестницы.")
        End If
        Dim result As BridgeConeStairDesignParameters = CloneStair(source)
        If result.DesignedProfile Is Nothing Then
            Throw New InvalidDataException("Проектный профиль лестницы не задан.")
        End If
        result.DesignedProfile.EndMode = BridgeConeStairEndMode.FixedRun
        result.DesignedProfile.RunLength = station
        Return result
    End Function

    ''' <summary>
    ''' Sets both azimuth and a fixed run from the anchor to the point. For example, anchor (0, 0)
    ''' and point (3, -4) give run 5 and azimuth Atan2(-4, 3) ≈ -53.13°, stored as 306.87°.
    ''' </summary>
    Private Shared Function MoveLowerFromAnchor(source As BridgeConeStairDesignParameters,
                                                anchorX As Double,
                                                anchorY As Double,
                                                pointValue As BridgeConeDesignPoint) As BridgeConeStairDesignParameters
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If
        RequireFinitePlanPoint(pointValue, "Конечная точка лестницы")
        If Not IsFinite(anchorX) OrElse Not IsFinite(anchorY) Then
            Throw New InvalidDataException("Начальная точка лестницы содержит недопустимые координаты.")
        End If
        Dim dx As Double = pointValue.X - anchorX
        Dim dy As Double = pointValue.Y - anchorY
        If Not IsFinite(dx) OrElse Not IsFinite(dy) Then
            Throw New InvalidDataException("Направление лестницы выходит за допустимый диапазон.")
        End If
        ' The zero check must come before dividing by scale, because 0/0 would produce NaN instead
        ' of a clear error.
        Dim scale As Double = Math.Max(Math.Abs(dx), Math.Abs(dy))
        If scale = 0.0R Then
            Throw New InvalidDataException("Начальная и конечная точки лестницы должны различаться.")
        End If
        ' Dividing by the larger component before squaring keeps the squares from overflowing at
        ' very large coordinates. For (3, -4): scale 4, 4·√(0.5625 + 1) = 5.
        Dim runLength As Double = scale * Math.Sqrt((dx / scale) ^ 2.0R + (dy / scale) ^ 2.0R)
        If Not IsFinite(runLength) Then
            Throw New InvalidDataException("Длина лестницы выходит за допустимый диапазон.")
        End If
        If runLength <= Tolerance Then
            Throw New InvalidDataException("Начальная и конечная точки лестницы должны различаться.")
        End If
        ' Обе точки задают одновременно направление и фактическую длину лестницы.
        Dim result As BridgeConeStairDesignParameters = CloneStair(source)
        If result.DesignedProfile Is Nothing Then
            Throw New InvalidDataException("Проектный профиль лестницы не задан.")
        End If
        With result.DesignedProfile
            .DirectionMode = BridgeConeStairDirectionMode.PlanAzimuth
            .PlanAzimuthDegrees = Math.Atan2(dy, dx) * 180.0R / Math.PI
            If .PlanAzimuthDegrees < 0.0R Then
                .PlanAzimuthDegrees += 360.0R
            End If
            .EndMode = BridgeConeStairEndMode.FixedRun
            .RunLength = runLength
        End With
        Return result
    End Function

    ''' <summary>
    ''' Only X and Y are checked; Z of a handle point is never read by these methods.
    ''' </summary>
    Private Shared Sub RequireFinitePlanPoint(point As BridgeConeDesignPoint, caption As String)
        If Double.IsNaN(point.X) OrElse Double.IsInfinity(point.X) OrElse
            Double.IsNaN(point.Y) OrElse Double.IsInfinity(point.Y) Then
            Throw New InvalidDataException(caption & " содержит недопустимые координаты.")
        End If
    End Sub

    ''' <summary>
    ''' A deep copy via Json.NET. Replace makes deserialization overwrite objects and collections
    ''' built by constructors instead of appending to them, so default items are not duplicated.
    ''' Only serialized members survive the copy.
    ''' </summary>
    Private Shared Function CloneStair(value As BridgeConeStairDesignParameters) As BridgeConeStairDesignParameters
        Return JsonConvert.DeserializeObject(Of BridgeConeStairDesignParameters)(JsonConvert.SerializeObject(value),
                                                                                 New JsonSerializerSettings() With {
                                                                                    .ObjectCreationHandling = ObjectCreationHandling.Replace})
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
