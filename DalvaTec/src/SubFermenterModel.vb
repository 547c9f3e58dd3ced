Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities
Imports Brep = Topomatic.Cad.Foundation.Brep

''' <summary>
''' Solids of the bearing blocks (подферменники) under the beams.
''' </summary>
Public NotInheritable Class SubFermenterModel

    Private Sub New()
    End Sub

    ''' <summary>The block between its top and bottom outlines, or Nothing.</summary>
    Public Shared Function CreateBearingShell(top As DwgPolyline3D, bottom As DwgPolyline3D) As Brep.Shell
        Return New CreateDwgObject(Nothing).createSolid3DByTwoPolylines3d(top, bottom, Nothing)
    End Function

    ''' <summary>The block from a closed, outward-wound triangle mesh (a clipped widening).</summary>
    Public Shared Function CreateBearingShell(mesh As BridgeCustomBeamMesh) As Brep.Shell
        If mesh Is Nothing Then Return Nothing
        Return BridgeCustomBeamGeometry.CreateShell(mesh)
    End Function

End Class
