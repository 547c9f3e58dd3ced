Imports Topomatic.Cad.Foundation

''' <summary>
''' A support point for the 2D preview: where it is in the model and where it is drawn.
''' </summary>
Public Class ProjectionPoint

    ''' <summary>Direction the support is looked at from.</summary>
    Public Enum projectView
        Front = 0
        Back = 1
        Left = 2
        Right = 3
    End Enum

    ''' <summary>The point in model coordinates.</summary>
    Public Property originPoint As Vector3D

    ''' <summary>The point in the coordinates the preview projects.</summary>
    Public Property projectPoint As Vector3D

End Class
