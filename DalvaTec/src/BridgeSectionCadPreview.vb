' Draws a line segment with a CadPen by calling its public instance DrawLine(Vector2D, Vector2D)
' through reflection, looked up once when the class is first used.
Imports System.Reflection
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class BridgeSectionCadPreview
    Private Shared ReadOnly DrawLineMethod As MethodInfo =
        GetType(CadPen).GetMethod(
        "DrawLine",
        BindingFlags.Instance Or BindingFlags.Public,
        Nothing,
        New Type() {GetType(Vector2D), GetType(Vector2D)},
        Nothing)

    Private Sub New()
    End Sub

    Friend Shared Sub DrawLine(pen As CadPen, first As Vector2D, second As Vector2D)
        ' When CadPen has no such overload, the lookup yields Nothing and the call silently draws
        ' nothing.
        If DrawLineMethod IsNot Nothing Then
            DrawLineMethod.Invoke(pen, New Object() {first, second})
        End If
    End Sub
End Class
