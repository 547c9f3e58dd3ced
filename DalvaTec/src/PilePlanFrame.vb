''' <summary>
''' Holds a snapshot of plan geometry and its nominal size that cannot be changed from outside. The
''' constructor deep-copies the given points and size array, and Points and NominalSize return fresh
''' copies on every read, so no caller's changes reach the stored state. Copying goes down through
''' the four vectors and both point dictionaries to every PointStructure field. Nothing is handled
''' at each level: a Nothing collection or point entry stays Nothing, a Nothing vector becomes a
''' default-constructed Vector3D, and a Nothing dictionary becomes an empty one. The size array
''' itself must not be Nothing, since the constructor calls Clone on it.
''' </summary>
Friend NotInheritable Class PilePlanFrame

    Private ReadOnly sourcePoints As PointsCollections
    Private ReadOnly sourceNominalSize As Double()

    Friend Sub New(points As PointsCollections, nominalSize As Double())
        sourcePoints = ClonePoints(points)
        sourceNominalSize = CType(nominalSize.Clone(), Double())
    End Sub

    Public ReadOnly Property Points As PointsCollections
        Get
            Return ClonePoints(sourcePoints)
        End Get
    End Property

    Public ReadOnly Property NominalSize As Double()
        Get
            Return CType(sourceNominalSize.Clone(), Double())
        End Get
    End Property

    Private Shared Function ClonePoints(source As PointsCollections) As PointsCollections
        If source Is Nothing Then Return Nothing

        Return New PointsCollections With {
            .CenterTopPoint = CloneVector(source.CenterTopPoint),
            .CenterBottomPoint = CloneVector(source.CenterBottomPoint),
            .StartAxisPoint = CloneVector(source.StartAxisPoint),
            .EndAxisPoint = CloneVector(source.EndAxisPoint),
            .ListPointModel = ClonePointDictionary(source.ListPointModel),
            .ListPointSecondModel = ClonePointDictionary(source.ListPointSecondModel)
        }
    End Function

    Private Shared Function CloneVector(source As Topomatic.Cad.Foundation.Vector3D) As Topomatic.Cad.Foundation.Vector3D
        If IsNothing(source) Then Return New Topomatic.Cad.Foundation.Vector3D()
        Return New Topomatic.Cad.Foundation.Vector3D(source.X, source.Y, source.Z)
    End Function

    Private Shared Function ClonePointDictionary(source As Dictionary(Of Integer, PointStructure)) As Dictionary(Of Integer, PointStructure)
        Dim result As New Dictionary(Of Integer, PointStructure)()
        If source Is Nothing Then Return result

        For Each pair In source
            result.Add(pair.Key, ClonePoint(pair.Value))
        Next
        Return result
    End Function

    Private Shared Function ClonePoint(source As PointStructure) As PointStructure
        If source Is Nothing Then Return Nothing

        Return New PointStructure With {
            .X = source.X,
            .Y = source.Y,
            .Z = source.Z,
            .dx = source.dx,
            .dy = source.dy,
            .dz = source.dz,
            .dz2 = source.dz2,
            .Code = source.Code,
            .Xproj = source.Xproj,
            .Yproj = source.Yproj,
            .Zproj = source.Zproj
        }
    End Function
End Class
