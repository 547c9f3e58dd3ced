' Converts a plan-view drag of a cone stair handle into a candidate design parameter set.
' CreateCandidate validates the request against the current state in order: the geometry
' fingerprint, a unique enabled cone, a unique enabled stair with a designed profile, and a unique
' computed geometry for both the cone and the stair. It also checks the recorded world positions
' of both the upper and the lower handle. It then clones the parameters and replaces that one
' stair with the result of the BridgeConeStairCadPlacement method chosen by the handle kind,
' passing the dropped point in the cone's local frame.
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeConeStairPlanHandleEdit

    ''' <summary>
    ''' Private constructor, so the class is used only through its shared CreateCandidate.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Every mismatch throws instead of returning Nothing, and no parameters are cloned or replaced
    ''' before validation finishes.
    ''' </summary>
    Friend Shared Function CreateCandidate(parameters As BridgeConeDesignParameters, geometries As IEnumerable(Of BridgeConeWorldGeometry), request As BridgeConeStairPlanHandleRequest) As BridgeConeDesignParameters
        If parameters Is Nothing Then Throw New ArgumentNullException("parameters")
        If geometries Is Nothing Then Throw New ArgumentNullException("geometries")
        If request Is Nothing Then Throw New ArgumentNullException("request")
        If parameters.Cones Is Nothing Then Throw New InvalidDataException("Список крайних конусов отсутствует.")

        ' Materialized once so the fingerprint check and the geometry lookup see the same items.
        Dim snapshot As List(Of BridgeConeWorldGeometry) = geometries.ToList()
        If Not String.Equals(BridgeConeDesignBuilder.CalculateFingerprint(snapshot), request.SourceFingerprint, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Параметры конусов или исходная геометрия изменились. Выберите ручку заново.")
        End If

        ' The cone and the stair are both located by index so the clone can be updated at the same
        ' positions. A missing id fails the same way as a duplicated one.
        Dim coneIndices As List(Of Integer) = Enumerable.Range(0, parameters.Cones.Count).
            Where(Function(index) parameters.Cones(index) IsNot Nothing AndAlso
                                  String.Equals(parameters.Cones(index).Id, request.ConeId, StringComparison.Ordinal)).
            ToList()
        If coneIndices.Count <> 1 Then Throw New InvalidDataException("Выбранный конус не найден или его идентификатор повторяется.")
        Dim coneIndex As Integer = coneIndices(0)
        Dim cone As BridgeConeEndDesignParameters = parameters.Cones(coneIndex)
        If Not cone.Enabled OrElse cone.Stairs Is Nothing Then Throw New InvalidDataException("Выбранный конус или список его лестниц недоступен.")

        Dim stairIndices As List(Of Integer) = Enumerable.Range(0, cone.Stairs.Count).
            Where(Function(index) cone.Stairs(index) IsNot Nothing AndAlso
                                  String.Equals(cone.Stairs(index).Id, request.StairId, StringComparison.Ordinal)).
            ToList()
        If stairIndices.Count <> 1 Then Throw New InvalidDataException("Выбранная лестница не найдена или её идентификатор повторяется.")
        Dim stairIndex As Integer = stairIndices(0)
        Dim stairParameters As BridgeConeStairDesignParameters = cone.Stairs(stairIndex)
        ' Only an enabled stair that has a DesignedProfile has editable plan handles.
        If Not stairParameters.Enabled OrElse stairParameters.DesignedProfile Is Nothing Then
            Throw New InvalidDataException("Выбранная проектная лестница недоступна.")
        End If

        Dim geometryMatches As List(Of BridgeConeWorldGeometry) = snapshot.Where(
            Function(value) value IsNot Nothing AndAlso
                            value.Local IsNot Nothing AndAlso
                            value.Local.Parameters IsNot Nothing AndAlso
                            String.Equals(value.Local.Parameters.Id, request.ConeId, StringComparison.Ordinal)).ToList()
        If geometryMatches.Count <> 1 Then
            Throw New InvalidDataException("Расчётная геометрия выбранного конуса неоднозначна.")
        End If
        Dim geometry As BridgeConeWorldGeometry = geometryMatches(0)

        ' The stair's computed geometry is found by StairId within the cone's local geometry. It
        ' must be unique and have a resolved designed profile, which supplies the handle positions
        ' checked below.
        Dim stairMatches As List(Of BridgeConeStairGeometryResult) = geometry.Local.StairGeometries.Where(
            Function(value) value IsNot Nothing AndAlso
                            String.Equals(value.StairId, request.StairId, StringComparison.Ordinal)).ToList()
        If stairMatches.Count <> 1 OrElse stairMatches(0).DesignedResolvedProfile Is Nothing Then
            Throw New InvalidDataException("Расчётная геометрия выбранной лестницы неоднозначна.")
        End If

        Dim profile As BridgeConeStairResolvedProfile = stairMatches(0).DesignedResolvedProfile
        ' The upper handle is the profile anchor at the upper walking elevation, and the lower
        ' handle is the profile end point at the end walking elevation. Both are checked whichever
        ' handle is dragged, so a change to either one invalidates the request.
        Dim upperWorld As Vector3D = geometry.Frame.ToWorld(profile.Anchor.X, profile.Anchor.Y, profile.UpperWalkingElevation)
        Dim lowerWorld As Vector3D = geometry.Frame.ToWorld(profile.EndPoint.X, profile.EndPoint.Y, profile.EndWalkingElevation)
        If Not SamePoint(request.OriginalUpper, upperWorld) OrElse Not SamePoint(request.OriginalLower, lowerWorld) Then
            Throw New InvalidDataException("Положение ручек лестницы изменилось. Выберите ручку заново.")
        End If

        ' The dropped point is placed at zero elevation and converted to local coordinates,
        ' without the rounding used by the road transition edit.
        Dim movedLocalPoint As BridgeConeDesignPoint = geometry.Frame.ToLocal(New Vector3D(request.WorldPoint.X, request.WorldPoint.Y, 0.0))
        Dim candidate As BridgeConeDesignParameters = BridgeConeDesignParameters.Clone(parameters)
        ' The stair is read from the clone, and the placement method's return value is written
        ' back to the same slot. Upper receives the whole local cone geometry, while LowerExtent
        ' and Direction receive the resolved profile from the current geometry.
        Dim candidateStair As BridgeConeStairDesignParameters = candidate.Cones(coneIndex).Stairs(stairIndex)
        Select Case request.Kind
            Case BridgeConeStairPlanHandleKind.Upper
                candidate.Cones(coneIndex).Stairs(stairIndex) = BridgeConeStairCadPlacement.MoveUpperHandle(candidateStair, geometry.Local, movedLocalPoint)
            Case BridgeConeStairPlanHandleKind.LowerExtent
                candidate.Cones(coneIndex).Stairs(stairIndex) = BridgeConeStairCadPlacement.MoveLowerExtentHandle(candidateStair, profile, movedLocalPoint)
            Case BridgeConeStairPlanHandleKind.Direction
                candidate.Cones(coneIndex).Stairs(stairIndex) = BridgeConeStairCadPlacement.MoveDirectionHandle(candidateStair, profile, movedLocalPoint)
            ' An unknown kind throws after cloning, so the clone is discarded and no candidate
            ' reaches the caller.
            Case Else
                Throw New InvalidDataException("Тип ручки лестницы задан неверно.")
        End Select

        Return candidate
    End Function

    ''' <summary>
    ''' Compares only X and Y using exact equality, so the recorded handle must match the recomputed
    ''' one bit for bit, and elevation is ignored.
    ''' </summary>
    Private Shared Function SamePoint(expected As Vector2D, actual As Vector3D) As Boolean
        Return expected.X = actual.X AndAlso expected.Y = actual.Y
    End Function

End Class
