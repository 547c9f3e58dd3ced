' Turns a plan-view drag of a road transition handle into a new set of cone design parameters.
' CreateCandidate first checks that the request still matches the current design: the geometry
' fingerprint, one enabled cone with the requested id and an enabled standard road transition, one
' computed geometry for that cone, and the handle's world endpoint. Only after these checks does
' it map the dropped point into the cone's local frame.
' BridgeConeRoadTransitionCadGeometry.SetExtent then derives new transition parameters, which
' replace the old ones on a clone of the parameters.
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports System.Math
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeConeRoadTransitionPlanHandleEdit

    ''' <summary>
    ''' Passed unchanged to SetExtent together with the moved point and the full guide.
    ''' </summary>
    Private Const ExtentTolerance As Double = 0.002

    ''' <summary>
    ''' Private constructor, so the class is used only through its shared CreateCandidate.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns a cloned parameter set in which only the selected cone's StandardRoadTransition is
    ''' replaced. Null arguments throw ArgumentNullException and every other rejection throws
    ''' InvalidDataException, and nothing is cloned or assigned until all checks pass.
    ''' </summary>
    Friend Shared Function CreateCandidate(parameters As BridgeConeDesignParameters, geometries As IEnumerable(Of BridgeConeWorldGeometry), request As BridgeConeRoadTransitionPlanHandleRequest) As BridgeConeDesignParameters
        If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
        If geometries Is Nothing Then Throw New ArgumentNullException("geometries")
        If request Is Nothing Then Throw New ArgumentNullException("request")
        If request.Side <> BridgeConeRoadTransitionGuideSide.Left AndAlso request.Side <> BridgeConeRoadTransitionGuideSide.Right Then
            Throw New InvalidDataException("Сторона дорожного сопряжения задана неверно.")
        End If
        If parameters.Cones Is Nothing Then Throw New InvalidDataException("Список крайних конусов отсутствует.")

        ' The sequence is materialized once, so the fingerprint and the later search for the
        ' cone's geometry read the same items.
        Dim snapshot As List(Of BridgeConeWorldGeometry) = geometries.ToList()
        ' The request carries the fingerprint taken when the handle was picked, and it is compared
        ' ordinally. A mismatch means the design or geometry was rebuilt since then, so the stale
        ' handle is refused.
        If Not String.Equals(BridgeConeDesignBuilder.CalculateFingerprint(snapshot), request.SourceFingerprint, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Параметры конусов или исходная геометрия изменились. Выберите ручку заново.")
        End If

        ' Indices are collected instead of objects so the same position can be addressed in the
        ' clone later. Null entries are skipped, and zero matches fail the same way as several
        ' matches.
        Dim coneIndices As List(Of Integer) = Enumerable.Range(0, parameters.Cones.Count).
            Where(Function(index) parameters.Cones(index) IsNot Nothing AndAlso
                                  String.Equals(parameters.Cones(index).Id, request.ConeId, StringComparison.Ordinal)).
            ToList()
        If coneIndices.Count <> 1 Then Throw New InvalidDataException("Выбранный конус не найден или его идентификатор повторяется.")
        Dim coneIndex As Integer = coneIndices(0)
        Dim cone As BridgeConeEndDesignParameters = parameters.Cones(coneIndex)
        If Not cone.Enabled Then Throw New InvalidDataException("Выбранный конус недоступен.")
        If cone.StandardRoadTransition Is Nothing OrElse Not cone.StandardRoadTransition.Enabled Then
            Throw New InvalidDataException("Дорожное сопряжение выбранного конуса недоступно.")
        End If

        ' The computed geometry is matched by the id stored in its local parameters, and there
        ' must be exactly one match that has a road transition result.
        Dim geometryMatches As List(Of BridgeConeWorldGeometry) = snapshot.Where(
            Function(value) value IsNot Nothing AndAlso
                            value.Local IsNot Nothing AndAlso
                            value.Local.Parameters IsNot Nothing AndAlso
                            String.Equals(value.Local.Parameters.Id, request.ConeId, StringComparison.Ordinal)).ToList()
        If geometryMatches.Count <> 1 OrElse geometryMatches(0).Local.RoadTransition Is Nothing Then
            Throw New InvalidDataException("Расчётная геометрия дорожного сопряжения неоднозначна или отсутствует.")
        End If
        Dim geometry As BridgeConeWorldGeometry = geometryMatches(0)
        Dim transition As BridgeConeRoadTransitionResult = geometry.Local.RoadTransition
        ' The last point of the active guide is the current handle position. The full guide must
        ' have at least two points and is what SetExtent receives with the moved point.
        Dim activeGuide As IList(Of BridgeConeDesignPoint) = If(request.Side = BridgeConeRoadTransitionGuideSide.Left, transition.ActiveLeftGuide, transition.ActiveRightGuide)
        Dim fullGuide As IList(Of BridgeConeDesignPoint) = If(request.Side = BridgeConeRoadTransitionGuideSide.Left, transition.FullLeftGuide, transition.FullRightGuide)
        If activeGuide Is Nothing OrElse activeGuide.Count = 0 OrElse fullGuide Is Nothing OrElse fullGuide.Count < 2 Then
            Throw New InvalidDataException("Направляющая дорожного сопряжения отсутствует.")
        End If
        ' The handle endpoint is converted to world coordinates and compared exactly in X and Y
        ' with the request, ignoring Z, so any difference rejects the edit.
        Dim originalLocal As BridgeConeDesignPoint = activeGuide(activeGuide.Count - 1)
        Dim originalWorld As Vector3D = geometry.Frame.ToWorld(originalLocal.X, originalLocal.Y, originalLocal.Z)
        If request.OriginalEndpoint.X <> originalWorld.X OrElse request.OriginalEndpoint.Y <> originalWorld.Y Then
            Throw New InvalidDataException("Положение ручки дорожного сопряжения изменилось. Выберите ручку заново.")
        End If

        ' The dropped point is taken at zero elevation before conversion. Local X and Y are then
        ' rounded to 12 decimals away from zero, so for example 3.0000000000004 becomes 3.0.
        Dim movedLocal As BridgeConeDesignPoint = geometry.Frame.ToLocal(New Vector3D(request.WorldPoint.X, request.WorldPoint.Y, 0.0))
        Dim movedX As Double = Round(movedLocal.X, 12, MidpointRounding.AwayFromZero)
        Dim movedY As Double = Round(movedLocal.Y, 12, MidpointRounding.AwayFromZero)
        Dim transitionParameters As BridgeConeStandardRoadTransitionParameters = BridgeConeRoadTransitionCadGeometry.SetExtent(
            cone.StandardRoadTransition,
            request.Side,
            fullGuide,
            movedX,
            movedY,
            ExtentTolerance)
        ' A Nothing result from SetExtent means no length could be derived for this point.
        If transitionParameters Is Nothing Then Throw New InvalidDataException("Не удалось вычислить длину дорожного сопряжения.")

        ' Only the selected cone's transition is reassigned on the clone, and every other value is
        ' whatever Clone produced.
        Dim candidate As BridgeConeDesignParameters = BridgeConeDesignParameters.Clone(parameters)
        candidate.Cones(coneIndex).StandardRoadTransition = transitionParameters
        Return candidate
    End Function

End Class
