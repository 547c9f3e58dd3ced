' Turns a plan-view drag of a standard side extension handle into a candidate parameter set in
' which the extent of the dragged side is rescaled. CreateCandidate first verifies that the
' request still describes the current state: the fingerprint, a unique enabled cone with a side
' extension and no enabled road transition, a unique computed extension, and the handle's recorded
' world endpoint. It then projects the dropped world point onto the two-point full guide in world
' coordinates. That side's reserve length is multiplied by the parameter this projection returns,
' and the result is stored as the side's extent on a clone.
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeConeStandardSideExtensionPlanHandleEdit

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns a clone in which only LeftExtent or RightExtent of the selected cone is changed.
    ''' Null arguments throw ArgumentNullException and every other failure throws
    ''' InvalidDataException.
    ''' </summary>
    Friend Shared Function CreateCandidate(parameters As BridgeConeDesignParameters, geometries As IEnumerable(Of BridgeConeWorldGeometry), request As BridgeConeStandardSideExtensionPlanHandleRequest) As BridgeConeDesignParameters
        If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
        If geometries Is Nothing Then Throw New ArgumentNullException("geometries")
        If request Is Nothing Then Throw New ArgumentNullException("request")
        ' Side must be exactly Left or Right, because later branches treat every value other than
        ' Left as Right.
        If request.Side <> BridgeConeStandardSideExtensionSide.Left AndAlso request.Side <> BridgeConeStandardSideExtensionSide.Right Then
            Throw New InvalidDataException("Сторона продления откоса задана неверно.")
        End If
        If parameters.Cones Is Nothing Then Throw New InvalidDataException("Список крайних конусов отсутствует.")

        Dim snapshot As List(Of BridgeConeWorldGeometry) = geometries.ToList()
        If Not String.Equals(BridgeConeDesignBuilder.CalculateFingerprint(snapshot), request.SourceFingerprint, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Параметры конусов или исходная геометрия изменились. Выберите ручку заново.")
        End If

        Dim coneIndices As List(Of Integer) = Enumerable.Range(0, parameters.Cones.Count).
            Where(Function(index) parameters.Cones(index) IsNot Nothing AndAlso
                                  String.Equals(parameters.Cones(index).Id, request.ConeId, StringComparison.Ordinal)).
            ToList()
        If coneIndices.Count <> 1 Then Throw New InvalidDataException("Выбранный конус не найден или его идентификатор повторяется.")
        Dim coneIndex As Integer = coneIndices(0)
        Dim cone As BridgeConeEndDesignParameters = parameters.Cones(coneIndex)
        If Not cone.Enabled Then Throw New InvalidDataException("Выбранный конус недоступен.")
        If cone.StandardSideExtension Is Nothing Then Throw New InvalidDataException("Продление откосов выбранного конуса недоступно.")
        ' Side extension handles are refused while the cone's road transition is enabled, so both
        ' handle edits never act on the same cone.
        If cone.StandardRoadTransition IsNot Nothing AndAlso cone.StandardRoadTransition.Enabled Then
            Throw New InvalidDataException("Продление откосов недоступно при включённом дорожном сопряжении.")
        End If

        Dim geometryMatches As List(Of BridgeConeWorldGeometry) = snapshot.Where(
            Function(value) value IsNot Nothing AndAlso
                            value.Local IsNot Nothing AndAlso
                            value.Local.Parameters IsNot Nothing AndAlso
                            String.Equals(value.Local.Parameters.Id, request.ConeId, StringComparison.Ordinal)).ToList()
        If geometryMatches.Count <> 1 OrElse geometryMatches(0).Local.StandardSideExtension Is Nothing Then
            Throw New InvalidDataException("Расчётная геометрия продления откосов неоднозначна или отсутствует.")
        End If
        Dim geometry As BridgeConeWorldGeometry = geometryMatches(0)
        Dim extension As BridgeConeStandardSideExtensionResult = geometry.Local.StandardSideExtension
        Dim activeGuide As IReadOnlyList(Of BridgeConeDesignPoint) = If(request.Side = BridgeConeStandardSideExtensionSide.Left, extension.LeftActiveGuide, extension.RightActiveGuide)
        Dim fullGuide As IReadOnlyList(Of BridgeConeDesignPoint) = If(request.Side = BridgeConeStandardSideExtensionSide.Left, extension.LeftFullGuide, extension.RightFullGuide)
        ' The full guide must have exactly two points, forming the single segment used for the
        ' projection.
        If activeGuide Is Nothing OrElse activeGuide.Count = 0 OrElse fullGuide Is Nothing OrElse fullGuide.Count <> 2 Then
            Throw New InvalidDataException("Направляющая продления откоса отсутствует.")
        End If
        ' The last point of the active guide is the handle. Its world X and Y must equal the
        ' request's endpoint exactly, otherwise the handle has moved since it was picked.
        Dim originalLocal As BridgeConeDesignPoint = activeGuide(activeGuide.Count - 1)
        Dim originalWorld As Vector3D = geometry.Frame.ToWorld(originalLocal.X, originalLocal.Y, originalLocal.Z)
        If request.OriginalEndpoint.X <> originalWorld.X OrElse request.OriginalEndpoint.Y <> originalWorld.Y Then
            Throw New InvalidDataException("Положение ручки продления откоса изменилось. Выберите ручку заново.")
        End If

        ' The full guide is converted into world plan coordinates so the projection happens in the
        ' same space as the dropped WorldPoint, which is never converted to local.
        Dim fullPolyline As Vector2D() = fullGuide.Select(
            Function(pointValue)
                Dim world As Vector3D = geometry.Frame.ToWorld(pointValue.X, pointValue.Y, pointValue.Z)
                Return New Vector2D(world.X, world.Y)
            End Function).ToArray()
        Dim projection As Vector2D = Nothing
        Dim projectedT As Double = Nothing
        ' TryProject gives the projected point and a parameter t along the guide polyline, and it
        ' fails when no projection exists.
        If Not BridgeConeStandardSideExtensionPlanProjection.TryProject(
            request.WorldPoint, fullPolyline, projection, projectedT) Then
            Throw New InvalidDataException("Не удалось вычислить длину продления откоса.")
        End If

        Dim candidate As BridgeConeDesignParameters = BridgeConeDesignParameters.Clone(parameters)
        Dim candidateParameters As BridgeConeStandardSideExtensionParameters = candidate.Cones(coneIndex).StandardSideExtension
        ' The new extent is the reserve length from the original cone scaled by t. For example, a
        ' reserve of 12.0 with t of 0.25 gives an extent of 3.0.
        If request.Side = BridgeConeStandardSideExtensionSide.Left Then
            candidateParameters.LeftExtent = cone.StandardSideExtension.LeftReserveLength * projectedT
        Else
            candidateParameters.RightExtent = cone.StandardSideExtension.RightReserveLength * projectedT
        End If
        Return candidate
    End Function

End Class
