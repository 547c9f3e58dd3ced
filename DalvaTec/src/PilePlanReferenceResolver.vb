''' <summary>
''' Chooses the plan base, support head or grillage, that a pile layout is placed against, and
''' builds a checked PilePlanFrame for it. ResolveEffective uses ExplicitPlanReference first, then
''' PlanReference when Mode is ByIntervals. Otherwise, including for a Nothing layout, it picks
''' Grillage only if hasPhysicalGrillage is true. ResolveFrame requires ListPointModel to hold
''' exactly one point each with code leftPt1, leftPt2, rightPt2 and rightPt1, matched ordinally, and
''' the first two sizes to be finite and positive. Any unknown reference or failed check throws
''' InvalidOperationException, so a model with two leftPt1 points is rejected.
''' </summary>
Friend NotInheritable Class PilePlanReferenceResolver
    Private Sub New()
    End Sub

    Friend Shared Function ResolveEffective(layout As PileLayoutDefinition,
                                            hasPhysicalGrillage As Boolean) As PilePlanReference
        If IsNothing(layout) Then
            Return If(hasPhysicalGrillage, PilePlanReference.Grillage, PilePlanReference.SupportHead)
        End If

        If layout.ExplicitPlanReference.HasValue Then
            ValidateReference(layout.ExplicitPlanReference.Value)
            Return layout.ExplicitPlanReference.Value
        End If

        If layout.Mode = PileLayoutMode.ByIntervals Then
            ValidateReference(layout.PlanReference)
            Return layout.PlanReference
        End If

        Return If(hasPhysicalGrillage, PilePlanReference.Grillage, PilePlanReference.SupportHead)
    End Function

    Friend Shared Function ResolveFrame(reference As PilePlanReference,
                                        supportHeadPoints As PointsCollections,
                                        grillagePoints As PointsCollections,
                                        supportHeadNominalSize As Double(),
                                        grillageNominalSize As Double()) As PilePlanFrame
        ValidateReference(reference)

        Dim points As PointsCollections =
            If(reference = PilePlanReference.SupportHead, supportHeadPoints, grillagePoints)
        Dim nominalSize As Double() =
            If(reference = PilePlanReference.SupportHead, supportHeadNominalSize, grillageNominalSize)
        ValidateFrame(points, nominalSize)

        Return New PilePlanFrame(points, nominalSize)
    End Function

    Private Shared Sub ValidateReference(value As PilePlanReference)
        If value <> PilePlanReference.SupportHead AndAlso
           value <> PilePlanReference.Grillage Then
            Throw New InvalidOperationException("Неизвестная плановая основа схемы свай.")
        End If
    End Sub

    Private Shared Sub ValidateFrame(points As PointsCollections,
                                     nominalSize As Double())
        If IsNothing(points) OrElse IsNothing(points.ListPointModel) Then
            Throw New InvalidOperationException("Не задана геометрия выбранной плановой основы свай.")
        End If

        Dim requiredCodes() As String = {"leftPt1", "leftPt2", "rightPt2", "rightPt1"}
        For Each requiredCode In requiredCodes
            Dim matches As Integer =
                points.ListPointModel.Values.Where(
                    Function(value) Not IsNothing(value) AndAlso
                                    String.Equals(value.Code, requiredCode, StringComparison.Ordinal)).Count()
            If matches <> 1 Then
                Throw New InvalidOperationException(
                    "Геометрия выбранной плановой основы не содержит точку " & requiredCode & ".")
            End If
        Next

        If IsNothing(nominalSize) OrElse nominalSize.Length < 2 OrElse
           Not IsFinitePositive(nominalSize(0)) OrElse
           Not IsFinitePositive(nominalSize(1)) Then
            Throw New InvalidOperationException(
                "Размеры выбранной плановой основы должны быть положительными конечными числами.")
        End If
    End Sub

    Private Shared Function IsFinitePositive(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso
               Not Double.IsInfinity(value) AndAlso
               value > 0
    End Function
End Class
