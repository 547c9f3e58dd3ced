Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg

''' <summary>
''' Layers of the bridges drawing.
''' </summary>
Public NotInheritable Class FuncStyles

    Private Sub New()
    End Sub

    ''' <summary>The layer with the name (case ignored), or Nothing.</summary>
    Public Shared Function getLayerDwgByName(drawing As Drawing, name As String) As DwgLayer
        If drawing Is Nothing OrElse String.IsNullOrWhiteSpace(name) Then Return Nothing
        For Each layer As DwgLayer In drawing.Layers
            If layer IsNot Nothing AndAlso String.Equals(layer.Name, name, StringComparison.OrdinalIgnoreCase) Then Return layer
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a layer with the colour index, the named linetype (Continuous when the drawing has
    ''' no such linetype), the lineweight in hundredths of a millimetre and the visibility.
    ''' Returns Nothing when there is no drawing or name.
    ''' </summary>
    Public Shared Function CreateLayerDwg(drawing As Drawing, name As String, colorIndex As Integer,
                                          linetypeName As String, weightCode As Integer, visible As Boolean) As DwgLayer
        If drawing Is Nothing OrElse String.IsNullOrWhiteSpace(name) Then Return Nothing
        Dim linetype As DwgLinetype = Nothing
        If Not String.IsNullOrWhiteSpace(linetypeName) Then drawing.Linetypes.Names.TryGetValue(linetypeName, linetype)
        If linetype Is Nothing Then linetype = drawing.Linetypes.Continuous
        Dim layer As DwgLayer = drawing.Layers.Add(name, New CadColor(colorIndex), linetype)
        If layer Is Nothing Then Return Nothing
        If [Enum].IsDefined(GetType(Lineweight), weightCode) Then layer.Lineweight = CType(weightCode, Lineweight)
        layer.Visible = visible
        Return layer
    End Function

End Class
