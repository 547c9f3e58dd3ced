Imports Topomatic.Cad.Foundation
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Constructions
Imports Topomatic.Visualization.Runtime

''' <summary>
''' 3D models of piles for the support previews and sections.
''' </summary>
Public NotInheritable Class PileModel

    Private Const CircleSegments As Integer = 20

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A new model of the pile, owned by the caller. With an active V1 pile layout and a template
    ''' document carrying the V1 axis contract, the template is placed on the pile axis
    ''' (PileNativeAxisAdapter). Otherwise the pile is a solid along its axis from the centre of
    ''' its bottom to the centre of its top: a 20-sided prism of the diameter for a bored pile, a
    ''' square of the width turned by Rotation for the others.
    ''' </summary>
    Public Shared Function CreatePreviewModel(pile As PilePillar, document As ConstructionDocument, layout As PileLayoutDefinition) As DwgModel3DElement
        If pile Is Nothing Then Throw New ArgumentNullException(NameOf(pile))
        If pile._elementBridgePoint Is Nothing Then Throw New InvalidOperationException("Для сваи не рассчитана ось.")

        Dim model As New DwgModel3DElement()
        Try
            If document IsNot Nothing AndAlso PileTemplateResolver.IsActiveV1(layout) AndAlso
               PileTemplateResolver.AxisContractVersion(document) = 1 Then
                Dim element As New ConstructedModel3dElement(document, New ImProperties())
                PileNativeAxisAdapter.Apply(model, element, pile)
                model.Element = element
                Return model
            End If

            Dim top As Vector3D = pile._elementBridgePoint.CenterTopPoint
            Dim bottom As Vector3D = pile._elementBridgePoint.CenterBottomPoint
            Dim axis As Vector3D = top - bottom
            If axis.Length <= 0.000000001 Then Throw New InvalidOperationException("Ось сваи должна иметь ненулевую длину.")
            axis.Normalize()

            ' The section frame: first axis along the pile's rotation, projected across the pile.
            Dim reference As New Vector3D(Math.Cos(pile.Rotation), Math.Sin(pile.Rotation), 0.0)
            reference = reference - axis * Vector3D.Dot(reference, axis)
            If reference.Length <= 0.000000001 Then reference = Vector3D.Cross(axis, Vector3D.UnitX)
            If reference.Length <= 0.000000001 Then reference = Vector3D.Cross(axis, Vector3D.UnitY)
            reference.Normalize()
            Dim side As Vector3D = Vector3D.Normalize(Vector3D.Cross(axis, reference))

            Dim ring As New List(Of Vector3D)()
            If pile.Type = PilePillar.TypePile.Drilling Then
                If Not (pile.Diameter > 0.0) Then Throw New InvalidOperationException("Диаметр буровой сваи должен быть положительным числом.")
                For index As Integer = 0 To CircleSegments - 1
                    Dim angle As Double = 2.0 * Math.PI * index / CircleSegments
                    ring.Add((reference * Math.Cos(angle) + side * Math.Sin(angle)) * (pile.Diameter / 2.0))
                Next
            Else
                If Not (pile.Width > 0.0) Then Throw New InvalidOperationException("Сторона сваи должна быть положительным числом.")
                Dim half As Double = pile.Width / 2.0
                ring.Add(reference * half + side * half)
                ring.Add(-reference * half + side * half)
                ring.Add(-reference * half - side * half)
                ring.Add(reference * half - side * half)
            End If

            Dim shell = CreateDwgObject.CreateLoftShell(ring.Select(Function(offset) top + offset).ToList(),
                                                        ring.Select(Function(offset) bottom + offset).ToList())
            If shell Is Nothing Then Throw New InvalidOperationException("Не удалось построить 3D-модель сваи.")
            model.Position = bottom
            model.Element = New StaticSolidElement("pile", "SmdxElement", New ImProperties(), shell, New ImDocuments()) With {.Origin = bottom}
            Return model
        Catch
            model.Dispose()
            Throw
        End Try
    End Function

End Class
