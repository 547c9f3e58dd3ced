Imports System.Collections.Generic

''' <summary>
''' Geometría de un sólido dentro de una escalera de cono.
''' </summary>
Public NotInheritable Class BridgeConeStairSolidGeometry
    Public ReadOnly Property Vertices As List(Of BridgeConeDesignPoint)
    Public ReadOnly Property Faces As List(Of Integer())
    Public ReadOnly Property Volume As Double

    Friend Sub New(ByVal vertices As List(Of BridgeConeDesignPoint), ByVal faces As List(Of Integer()), ByVal volume As Double)
        ' The lists are kept by reference, so later changes by the caller show through.
        Me.Vertices = vertices
        Me.Faces = faces
        Me.Volume = volume
    End Sub
End Class

''' <summary>
''' Geometría de un componente de una escalera de cono. Un componente puede
''' estar compuesto por múltiples sólidos.
''' </summary>
Public NotInheritable Class BridgeConeStairComponentGeometry
    Public ReadOnly Property Id As String
    Public ReadOnly Property Mark As String
    Public ReadOnly Property Role As String
    Public ReadOnly Property Material As String
    Public ReadOnly Property Solids As List(Of BridgeConeStairSolidGeometry)
    ''' <summary>
    ''' Volume and Mass are not derived from Solids here, so whoever adds solids must set them.
    ''' </summary>
    Public Property Volume As Double
    Public Property Mass As Double

    Friend Sub New(ByVal id As String, ByVal mark As String, ByVal role As String, ByVal material As String)
        Me.Id = id
        ' A null mark becomes an empty string, while id, role and material are stored as given
        ' and may be null.
        Me.Mark = If(mark, String.Empty)
        Me.Role = role
        Me.Material = material
        ' Starts empty so callers can add solids.
        Me.Solids = New List(Of BridgeConeStairSolidGeometry)()
    End Sub
End Class
