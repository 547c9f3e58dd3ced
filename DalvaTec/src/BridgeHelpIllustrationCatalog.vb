' Turns a topic id into an illustration by looking up a resource base name and hotspot areas in
' BridgeHelpIllustrationMap, then maps hotspots onto the drawn image bounds.
Imports System.Drawing

''' <summary>
''' Slår upp illustrationer per ämnes-id. Bilderna ligger som embedded resources.
''' </summary>
Public NotInheritable Class BridgeHelpIllustrationCatalog

    Private Const ResourcePrefix As String = "DalvaTec."

    Private Sub New()
    End Sub

    Public Shared Function GetIllustration(topicId As String) As BridgeHelpIllustration
        ' A null id is treated as empty, so blank or whitespace-only ids return Nothing without
        ' reaching the map.
        Dim key = (If(topicId, String.Empty)).Trim()
        If key.Length = 0 Then
            Return Nothing
        End If
        Dim fileBase As String = Nothing
        Dim areas As RectangleF() = Nothing
        If Not BridgeHelpIllustrationMap.TryGet(key, fileBase, areas) Then
            Return Nothing
        End If
        ' For a mapped base name "x", the resource name becomes "DalvaTec.x.png".
        Dim illustration = New BridgeHelpIllustration() With {
                .ResourceName = ResourcePrefix & fileBase & ".png"
            }
        ' Each call builds a new list, so callers never share one hotspot collection.
        illustration.Hotspots.AddRange(areas)
        Return illustration
    End Function

    ''' <summary>
    ''' The normalized rectangle is scaled by the image size and shifted by its origin, so (0.5,
    ''' 0.25, 0.1, 0.2) in bounds (10, 20, 200, 100) gives (110, 45, 20, 20).
    ''' </summary>
    Public Shared Function ScaleHotspot(normalized As RectangleF, imageBounds As RectangleF) As RectangleF
        Return New RectangleF(
            imageBounds.X + normalized.X * imageBounds.Width,
            imageBounds.Y + normalized.Y * imageBounds.Height,
            normalized.Width * imageBounds.Width,
            normalized.Height * imageBounds.Height)
    End Function

End Class
