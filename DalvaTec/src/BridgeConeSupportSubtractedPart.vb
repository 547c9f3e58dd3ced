' Stores per-part shells with gross, net and removed volumes, and builds CAD model elements from a
' list of shells. A snapshot materialises its parts under a source fingerprint. The factory
' centres every shell on the first shell's bounding-box centre, orients them along a frame's
' outward and right directions, checks that each is closed with nonzero volume, and places the
' resulting compound at that centre in world coordinates.
Imports System.Drawing
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime

Friend NotInheritable Class BridgeConeNativeSubtractedPart
    Friend Sub New(partKey As String,
                   kind As BridgeConeSubtractedPartKind,
                   shells As IEnumerable(Of Shell),
                   grossVolume As Double,
                   netVolume As Double,
                   removedVolume As Double)
        Me.PartKey = partKey
        Me.Kind = kind
        ' Every shell passes through CloneShell once, and the results are collected into a list
        ' here.
        Me.Shells = shells.Select(AddressOf BridgeConeSupportSubtractionAdapter.CloneShell).ToList()
        Me.GrossVolume = grossVolume
        Me.NetVolume = netVolume
        Me.RemovedVolume = removedVolume
    End Sub

    Friend ReadOnly Property PartKey As String
    Friend ReadOnly Property Kind As BridgeConeSubtractedPartKind
    Friend ReadOnly Property Shells As List(Of Shell)
    Friend ReadOnly Property GrossVolume As Double
    Friend ReadOnly Property NetVolume As Double
    Friend ReadOnly Property RemovedVolume As Double
End Class

Friend NotInheritable Class BridgeConeSupportSubtractionSnapshot
    Friend Sub New(sourceFingerprint As String, parts As IEnumerable(Of BridgeConeNativeSubtractedPart))
        Me.SourceFingerprint = sourceFingerprint
        ' ToList enumerates the input once, so a lazy sequence is not evaluated again on later
        ' reads.
        Me.Parts = parts.ToList()
    End Sub

    Friend ReadOnly Property SourceFingerprint As String
    Friend ReadOnly Property Parts As List(Of BridgeConeNativeSubtractedPart)
End Class

Friend NotInheritable Class BridgeConeSupportSubtractedMaterialFactory
    Private Sub New()
    End Sub

    Friend Shared Function CreateEntity(name As String,
                                        geometry As BridgeConeWorldGeometry,
                                        shells As IList(Of Shell),
                                        color As Color) As DwgModel3DElement
        If geometry Is Nothing Then Throw New ArgumentNullException(NameOf(geometry))
        ' A null or empty list has no first shell to anchor on, so it fails early with the body's
        ' name.
        If shells Is Nothing OrElse shells.Count = 0 Then
            Throw New InvalidOperationException($"Остаток тела «{name}» отсутствует.")
        End If

        ' The first shell sets the pivot for all shells: if its box spans 0 to 4 in X, the centre
        ' X is 2 and every shell is shifted by -2.
        Dim localCenter = Tools.GetBounds(shells(0)).Center
        Dim anchor = geometry.Frame.ToWorld(localCenter.X, localCenter.Y, localCenter.Z)
        ' The outward and right directions have their Z set to 0, so the axes stay horizontal
        ' while Z stays vertical.
        Dim axes = Matrix.CreateUCS(
            Vector3D.Empty,
            New Vector3D(geometry.Frame.OutwardX, geometry.Frame.OutwardY, 0.0),
            New Vector3D(geometry.Frame.RightX, geometry.Frame.RightY, 0.0),
            Vector3D.UnitZ)
        ' The centring translation is combined with the axis matrix, so every shell gets the same
        ' shift and rotation.
        Dim localMatrix = Matrix.CreateTranslation(-localCenter.X, -localCenter.Y, -localCenter.Z) * axes

        Dim compound As New Compound3DElement(name, "SmdxElement", New ImProperties(), New ImDocuments())
        For index = 0 To shells.Count - 1
            Dim shell = BridgeConeSupportSubtractionAdapter.CloneShell(shells(index))
            Tools.Multmatrix(localMatrix, shell)
            ' The check runs after the transform, so a transform that reverses orientation is
            ' corrected by the flip there.
            EnsureValidPositive(shell, name)
            ' Display names count from 1, while the compound keys below count from 0.
            Dim element As New StaticSolidElement(name & " · " & (index + 1).ToString(),
                                                  "SmdxElement",
                                                  New ImProperties(),
                                                  shell,
                                                  New ImDocuments()) With {.Origin = Vector3D.Empty}
            element.Color = color
            compound.Add("solid:" & index.ToString(), element, Vector3D.Empty)
        Next

        ' The anchor is the same pivot expressed in world coordinates, which puts the centred
        ' geometry back in place.
        Return New DwgModel3DElement() With {.Position = anchor, .Element = compound}
    End Function

    Private Shared Sub EnsureValidPositive(shell As Shell, name As String)
        ' The shell must have faces and edges, every edge must border exactly two faces, and
        ' Tools.IsSolid must accept it.
        If shell Is Nothing OrElse shell.Faces.Count() = 0 OrElse shell.Edges.Count() = 0 OrElse
           shell.Edges.Cast(Of Edge).Any(Function(edge) edge.FacesCount <> 2) OrElse
           Not Tools.IsSolid(shell) Then
            Throw New InvalidOperationException($"Остаток тела «{name}» не является замкнутым.")
        End If
        Dim volume As Double
        Dim center, momentum, fault As Vector3D
        Tools.MassProperties(shell, volume, center, momentum, fault)
        If Double.IsNaN(volume) OrElse Double.IsInfinity(volume) OrElse volume = 0.0 Then
            Throw New InvalidOperationException($"Остаток тела «{name}» имеет нулевой объём.")
        End If
        ' A negative signed volume is corrected by flipping the shell rather than being rejected.
        If volume < 0.0 Then Tools.Flip(shell)
    End Sub
End Class
