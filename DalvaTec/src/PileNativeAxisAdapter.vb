' Checks a pile's computed axis and its type-specific dimensions, then drives a 3D model element
' from them. Template properties are written by tag, the entity is placed at the axis top with its
' normal along the axis, and its rotation is solved so that the template's local X direction
' matches the pile's rotation direction. ReadAxisData is the single source of axis geometry for
' every other step. In Apply, validation runs before any property or entity value is changed.
' Every rule failure is raised as an InvalidOperationException carrying a user-facing message.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Visualization.Constructions
Imports Topomatic.Visualization.Runtime

Friend NotInheritable Class PileNativeAxisAdapter
    ''' <summary>
    ''' Tolerance shared by IsPositiveFinite and the prismatic length check, so values at or below
    ''' 1e-9 count as zero.
    ''' </summary>
    Private Const GeometryEpsilon As Double = 0.000000001

    Private Sub New()
    End Sub

    Friend Shared Sub Validate(ByVal pile As PilePillar)
        ' Called only for its checks, and its result is discarded here. It throws if the axis is
        ' missing, non-finite or zero-length.
        ReadAxisData(pile)
        If Not IsFinite(pile.Rotation) Then
            Throw New InvalidOperationException("Угол поворота сваи должен быть конечным числом.")
        End If

        If pile.Type = PilePillar.TypePile.Prismatic Then
            If Not IsPositiveFinite(pile.Width) Then
                Throw New InvalidOperationException("Сторона призматической сваи должна быть положительным числом.")
            End If
            ' The axis must be longer than Width by more than the tolerance, because the error
            ' text treats Width as the tip height. For example, a Width of 0.4 needs an axis
            ' length above 0.400000001.
            If ReadAxisData(pile).Length <= pile.Width + GeometryEpsilon Then
                Throw New InvalidOperationException("Длина призматической сваи должна превышать высоту наконечника.")
            End If
        ElseIf pile.Type = PilePillar.TypePile.Drilling Then
            ValidateCircleSegments(pile, ReadAxisData(pile).Length)
        Else
            ' Only the prismatic and drilling types are accepted; any other type is rejected.
            Throw New InvalidOperationException("Тип сваи не поддерживается шаблоном оси V1.")
        End If
    End Sub

    Friend Shared Sub Apply(ByVal entity As DwgModel3DElement,
                            ByVal element As ConstructedModel3dElement,
                            ByVal pile As PilePillar)
        If entity Is Nothing Then Throw New ArgumentNullException(NameOf(entity))
        If element Is Nothing Then Throw New ArgumentNullException(NameOf(element))

        ' A null pile reaches ReadAxisData and surfaces as InvalidOperationException, not
        ' ArgumentNullException.
        Dim axis = ReadAxisData(pile)
        Validate(pile)
        ApplyAxisProperties(element, pile, axis.Length)

        entity.Position = axis.Top
        ' Scale and rotation are reset first so that entity.Matrix below reflects only position
        ' and normal. The final rotation is then measured from that base orientation.
        entity.Scale = New Vector3D(1.0, 1.0, 1.0)
        entity.Normal = axis.Normal
        entity.Rotation = 0.0

        ' The template X axis and the pile direction are both projected onto the plane
        ' perpendicular to the axis, so the angle between them is measured in that plane. Either
        ' call throws if its vector is parallel to the axis.
        Dim templateAxis = ProjectAndNormalize(
            Vector3D.TransformNormal(New Vector3D(1.0, 0.0, 0.0), entity.Matrix),
            axis.Normal,
            "локальная ось X шаблона")
        Dim pileAxis = ProjectAndNormalize(
            New Vector3D(Math.Cos(pile.Rotation), Math.Sin(pile.Rotation), 0.0),
            axis.Normal,
            "направление поворота сваи")
        ' Computes a signed angle: the sine comes from the triple product with the normal and the
        ' cosine from the dot product. For example, template (1,0,0), pile (0,1,0) and normal
        ' (0,0,1) give a sine of 1, a cosine of 0 and a rotation of π/2.
        Dim sine = Dot(Cross(templateAxis, pileAxis), axis.Normal)
        Dim cosine = Dot(templateAxis, pileAxis)
        Dim rotation = Math.Atan2(sine, cosine)
        If Not IsFinite(rotation) Then
            Throw New InvalidOperationException("Не удалось вычислить поворот модели сваи.")
        End If
        entity.Rotation = rotation
    End Sub

    ''' <summary>
    ''' The direction runs from bottom to top, so Normal points toward the top. For example, top
    ''' (0,0,10) and bottom (0,0,0) give a length of 10 and a normal of (0,0,1).
    ''' </summary>
    Private Shared Function ReadAxisData(ByVal pile As PilePillar) As AxisData
        If pile Is Nothing OrElse pile._elementBridgePoint Is Nothing Then
            Throw New InvalidOperationException("Для сваи не рассчитана ось.")
        End If

        Dim top = pile._elementBridgePoint.CenterTopPoint
        Dim bottom = pile._elementBridgePoint.CenterBottomPoint
        If Not IsFiniteVector(top) OrElse Not IsFiniteVector(bottom) Then
            Throw New InvalidOperationException("Координаты оси сваи должны быть конечными числами.")
        End If

        Dim direction = New Vector3D(
            top.X - bottom.X,
            top.Y - bottom.Y,
            top.Z - bottom.Z)
        Dim length = Math.Sqrt(Dot(direction, direction))
        If Not IsPositiveFinite(length) Then
            Throw New InvalidOperationException("Ось сваи должна иметь ненулевую длину.")
        End If

        Return New AxisData With {
            .Top = top,
            .Bottom = bottom,
            .Length = length,
            .Normal = New Vector3D(direction.X / length, direction.Y / length, direction.Z / length)
        }
    End Function

    Private Shared Sub ValidateCircleSegments(ByVal pile As PilePillar, ByVal length As Double)
        If Not IsPositiveFinite(pile.Diameter) Then
            Throw New InvalidOperationException("Диаметр буровой сваи должен быть положительным числом.")
        End If

        If pile.Expand Then
            ' The expansion rules are: WidthExpand is at least Diameter, HeightDownExpand lies in
            ' [0, HeightExpand), and DegExpand lies in (1e-9, 90) degrees.
            If Not IsPositiveFinite(pile.WidthExpand) OrElse pile.WidthExpand < pile.Diameter OrElse
               Not IsPositiveFinite(pile.HeightExpand) OrElse Not IsFinite(pile.HeightDownExpand) OrElse
               pile.HeightDownExpand < 0.0 OrElse pile.HeightDownExpand >= pile.HeightExpand OrElse
               Not IsPositiveFinite(pile.DegExpand) OrElse pile.DegExpand >= 90.0 Then
                Throw New InvalidOperationException("Параметры уширения буровой сваи заданы некорректно.")
            End If

            Dim angle = pile.DegExpand * Math.PI / 180.0
            ' Each side's overhang is divided by the tangent of the angle. For example, Diameter
            ' 1.0, WidthExpand 2.0 and 45° give 0.5. With a length of 10 and HeightExpand 1.5,
            ' middleLength is 10 − 0.5 − 1.5 = 8.0.
            Dim upperLength = (pile.WidthExpand - pile.Diameter) / 2.0 / Math.Tan(angle)
            Dim lowerLength = pile.HeightExpand - pile.HeightDownExpand
            Dim middleLength = length - upperLength - pile.HeightExpand
            ' upperLength may be zero when WidthExpand equals Diameter, but the lower and middle
            ' sections must both be positive.
            If Not IsFinite(upperLength) OrElse upperLength < 0.0 OrElse
               Not IsPositiveFinite(lowerLength) OrElse Not IsPositiveFinite(middleLength) Then
                Throw New InvalidOperationException("Уширение не помещается в рассчитанную длину сваи.")
            End If
        End If
    End Sub

    Private Shared Sub ApplyAxisProperties(ByVal element As ConstructedModel3dElement,
                                           ByVal pile As PilePillar,
                                           ByVal length As Double)
        Dim properties = element.GetProperties()
        If properties Is Nothing Then
            Throw New InvalidOperationException("Шаблон сваи не содержит свойства.")
        End If

        element.BeginUpdate()
        Try
            ' Properties are matched by tag, and a tag absent from the template is silently
            ' skipped. Height is forced to 0 and both angles to 90.
            For index As Integer = 0 To properties.Count - 1
                Dim item = properties(index)
                Select Case If(item.Tag, String.Empty)
                    Case "bridge_piles_length"
                        item.Value = length
                    Case "bridge_piles_height"
                        item.Value = 0.0
                    Case "bridge_piles_angleX", "bridge_piles_angleY"
                        item.Value = 90.0
                    Case "bridge_piles_direction"
                        item.Value = pile.Width * 1000.0
                    Case "bridge_piles_diam"
                        item.Value = pile.Diameter
                    Case "bridge_piles_ushir"
                        item.Value = If(pile.Expand, "Да", "Нет")
                End Select
            Next
        Finally
            ' EndUpdate sits in Finally so that the update is closed even if a value setter
            ' throws.
            element.EndUpdate()
        End Try

        If pile.Expand Then
            ' Properties are fetched again after the first update closes, so the expansion tags
            ' are looked up in the list as it stands once bridge_piles_ushir has been set.
            properties = element.GetProperties()
            element.BeginUpdate()
            Try
                For index As Integer = 0 To properties.Count - 1
                    Dim item = properties(index)
                    Select Case If(item.Tag, String.Empty)
                        Case "bridge_piles_ushir_down"
                            item.Value = pile.HeightExpand
                        Case "bridge_piles_ushir_diam"
                            item.Value = pile.WidthExpand
                        Case "bridge_piles_ushir_downtoushir"
                            item.Value = pile.HeightDownExpand
                        Case "bridge_piles_ushir_grade"
                            item.Value = pile.DegExpand
                    End Select
                Next
            Finally
                element.EndUpdate()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removes the component of value along normal, which assumes a unit normal such as
    ''' ReadAxisData supplies. It throws, naming the description, when the remainder is near zero.
    ''' </summary>
    Private Shared Function ProjectAndNormalize(ByVal value As Vector3D,
                                                ByVal normal As Vector3D,
                                                ByVal description As String) As Vector3D
        Dim projection = Dot(value, normal)
        Dim projected = New Vector3D(
            value.X - normal.X * projection,
            value.Y - normal.Y * projection,
            value.Z - normal.Z * projection)
        Dim length = Math.Sqrt(Dot(projected, projected))
        If Not IsPositiveFinite(length) Then
            Throw New InvalidOperationException("Не удалось определить " & description & ".")
        End If

        Return New Vector3D(
            projected.X / length,
            projected.Y / length,
            projected.Z / length)
    End Function

    Private Shared Function Cross(ByVal first As Vector3D, ByVal second As Vector3D) As Vector3D
        Return New Vector3D(
            first.Y * second.Z - first.Z * second.Y,
            first.Z * second.X - first.X * second.Z,
            first.X * second.Y - first.Y * second.X)
    End Function

    Private Shared Function Dot(ByVal first As Vector3D, ByVal second As Vector3D) As Double
        Return first.X * second.X + first.Y * second.Y + first.Z * second.Z
    End Function

    Private Shared Function IsFiniteVector(ByVal value As Vector3D) As Boolean
        Return IsFinite(value.X) AndAlso IsFinite(value.Y) AndAlso IsFinite(value.Z)
    End Function

    Private Shared Function IsPositiveFinite(ByVal value As Double) As Boolean
        ' Rejects NaN and infinities as well as values at or below the tolerance.
        Return IsFinite(value) AndAlso value > GeometryEpsilon
    End Function

    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Holds one snapshot of the axis. Normal is the unit vector from Bottom to Top.
    ''' </summary>
    Private Class AxisData
        Public Top As Vector3D
        Public Bottom As Vector3D
        Public Normal As Vector3D
        Public Length As Double
    End Class
End Class
