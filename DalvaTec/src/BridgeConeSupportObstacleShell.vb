' Holds one obstacle shell together with its bounding box, a planarity flag and a fingerprint
' string. The constructor stores a private copy and computes the box once from it. The public
' Shell and Bounds properties hand out fresh copies, while the Friend Owned properties expose the
' stored instances, so any change made through them alters this object.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep

''' <summary>
''' Вспомогательный класс BridgeConeSupportObstacleShell для модуля DalvaTec.
''' </summary>
Friend NotInheritable Class BridgeConeSupportObstacleShell

    Private ReadOnly shellValue As Shell
    Private ReadOnly boundsValue As BoundingBox3D

    ''' <summary>
    ''' Создаёт вспомогательный объект BridgeConeSupportObstacleShell.
    ''' </summary>
    Friend Sub New(
                                           ByVal shell As Shell,
                                           ByVal isLinearPlanar As Boolean,
                                           ByVal geometryFingerprint As String)

        ' Copying separates the stored shell from later changes to the argument.
        shellValue = BridgeConeSupportSubtractionAdapter.CloneShell(shell)
        boundsValue = Tools.GetBounds(shellValue)

        Me.IsLinearPlanar = isLinearPlanar
        Me.GeometryFingerprint = geometryFingerprint
    End Sub

    Public ReadOnly Property Shell As Shell
        Get
            ' Each read returns a new copy, so changes by the caller do not reach the stored
            ' shell.
            Return BridgeConeSupportSubtractionAdapter.CloneShell(shellValue)
        End Get
    End Property

    ''' <summary>
    ''' Возвращает копию ограничивающего параллелепипеда.
    ''' </summary>
    Public ReadOnly Property Bounds As BoundingBox3D
        Get
            ' Rebuilt from the stored corners on every read instead of returning the stored box.
            Return New BoundingBox3D(
                New Vector3D(boundsValue.Left, boundsValue.Bottom, boundsValue.Near),
                New Vector3D(boundsValue.Right, boundsValue.Top, boundsValue.Far))
        End Get
    End Property

    Public ReadOnly Property IsLinearPlanar As Boolean
    Public ReadOnly Property GeometryFingerprint As String

    ''' <summary>
    ''' Возвращает собственную оболочку без копирования.
    ''' </summary>
    Friend ReadOnly Property OwnedShell As Shell
        Get
            ' No copy is made: changes to the returned shell change this obstacle, and the stored
            ' bounds are not recomputed.
            Return shellValue
        End Get
    End Property

    ''' <summary>
    ''' Возвращает собственный ограничивающий параллелепипед без копирования.
    ''' </summary>
    Friend ReadOnly Property OwnedBounds As BoundingBox3D
        Get
            Return boundsValue
        End Get
    End Property

End Class
