Imports Topomatic.Cad.Foundation
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime

''' <summary>
''' 3D models of support racks (стойки).
''' </summary>
Public NotInheritable Class RackModel

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Puts the custom rack's solid into the model: the definition's world mesh between the
    ''' bottom and top centres, turned by rotationDegrees, as a closed B-rep placed at the bottom
    ''' centre.
    ''' </summary>
    Public Shared Sub ApplyCustomRackGeometry(model As DwgModel3DElement,
                                              definition As BridgeCustomRackDefinition,
                                              bottom As Vector3D,
                                              top As Vector3D,
                                              rotationDegrees As Double)
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))
        Dim mesh As BridgeCustomBeamMesh = BridgeCustomRackGeometry.CreateWorldMesh(definition, bottom, top, rotationDegrees)
        If mesh Is Nothing OrElse mesh.Triangles.Count = 0 Then Throw New InvalidOperationException("Не удалось построить сетку пользовательской стойки.")
        Dim shell = BridgeCustomBeamGeometry.CreateShell(mesh)
        model.Position = bottom
        model.Element = New StaticSolidElement("rack", "SmdxElement", New ImProperties(), shell, New ImDocuments()) With {.Origin = bottom}
    End Sub

End Class
