Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' The appearance of a bridge element: colour (ACI index; 0 = by block, 256 = by layer), layer,
''' linetype and its scale, lineweight (hundredths of a millimetre; -1 by layer, -2 by block),
''' polyline width, and for plans the fill colour and hatch. An empty value means "leave as is".
''' </summary>
Public Class BridgeAppearanceValues

    ''' <summary>
    ''' DisplayName captions label the properties in the dialog's PropertyGrid. Every property is
    ''' nullable or a string, so Nothing, or a blank string, means "leave unchanged".
    ''' </summary>
    <DisplayName("Цвет (индекс)")>
    Public Property CadColorValue As Integer?
    <DisplayName("Слой")>
    Public Property LayerName As String
    <DisplayName("Тип линии")>
    Public Property LinetypeName As String
    <DisplayName("Масштаб типа линии")>
    Public Property LinetypeScale As Double?
    <DisplayName("Вес линии")>
    Public Property Lineweight As Integer?
    <DisplayName("Ширина полилинии")>
    Public Property Width As Double?
    <DisplayName("Цвет заливки (индекс)")>
    Public Property FillColorValue As Integer?
    <DisplayName("Штриховка (SOLID/ANSI31)")>
    Public Property HatchPatternName As String

    ''' <summary>The values an entity has now.</summary>
    Public Shared Function FromEntity(entity As DwgEntity) As BridgeAppearanceValues
        Dim result As New BridgeAppearanceValues()
        If entity Is Nothing Then Return result
        ' The colour is stored in its compressed integer form, the same form ApplyTo turns back
        ' with FromCompressValue.
        result.CadColorValue = entity.Color.ToCompressValue()
        result.LayerName = If(entity.Layer Is Nothing, Nothing, entity.Layer.Name)
        result.LinetypeName = If(entity.Linetype Is Nothing, Nothing, entity.Linetype.Name)
        result.LinetypeScale = entity.LinetypeScale
        ' The Lineweight enum is stored as its integer value.
        result.Lineweight = CInt(entity.Lineweight)
        Dim polyline = TryCast(entity, DwgPolyline)
        ' Width is read only from polylines, and fill and hatch only from plan outline and cone
        ' plan entities. Other entities leave those values as Nothing.
        If polyline IsNot Nothing Then result.Width = polyline.Width
        Dim plan = TryCast(entity, BridgePlanOutlineEntity)
        If plan IsNot Nothing Then
            result.FillColorValue = plan.FillColor.ToCompressValue()
            result.HatchPatternName = plan.HatchPatternName
        End If
        Dim cone = TryCast(entity, BridgeConePlanEntity)
        If cone IsNot Nothing Then
            result.FillColorValue = cone.FillColor.ToCompressValue()
            result.HatchPatternName = cone.HatchPatternName
        End If
        Return result
    End Function

    ''' <summary>True when no value is set.</summary>
    <Browsable(False)>
    <JsonIgnore>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Whitespace-only strings count as unset, which is the same test ApplyTo and Merge
            ' use.
            Return Not CadColorValue.HasValue AndAlso String.IsNullOrWhiteSpace(LayerName) AndAlso String.IsNullOrWhiteSpace(LinetypeName) AndAlso
                Not LinetypeScale.HasValue AndAlso Not Lineweight.HasValue AndAlso Not Width.HasValue AndAlso
                Not FillColorValue.HasValue AndAlso String.IsNullOrWhiteSpace(HatchPatternName)
        End Get
    End Property

    ''' <summary>
    ''' Writes the set values into the entity. A layer or linetype that the drawing lacks is
    ''' created (layer) or left unchanged (linetype). Values an entity cannot take are skipped.
    ''' </summary>
    Public Sub ApplyTo(entity As DwgEntity, drawing As Drawing)
        If entity Is Nothing Then Return
        If CadColorValue.HasValue Then entity.Color = CadColor.FromCompressValue(CadColorValue.Value)
        ' Without a drawing, layer and linetype are skipped but the other values are still
        ' applied.
        If drawing IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(LayerName) Then
            ' The name is trimmed and compared without regard to case, so "  Deck " matches an
            ' existing layer "DECK".
            Dim layer = drawing.Layers.FirstOrDefault(Function(item) String.Equals(item.Name, LayerName.Trim(), StringComparison.OrdinalIgnoreCase))
            ' A missing layer is created under the trimmed name with colour 7.
            If layer Is Nothing Then layer = drawing.Layers.Add(LayerName.Trim(), New CadColor(7), Nothing)
            entity.Layer = layer
        End If
        If drawing IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(LinetypeName) Then
            Dim linetype = drawing.Linetypes.FirstOrDefault(Function(item) String.Equals(item.Name, LinetypeName.Trim(), StringComparison.OrdinalIgnoreCase))
            ' A linetype the drawing lacks is skipped silently.
            If linetype IsNot Nothing Then entity.Linetype = linetype
        End If
        ' A scale of zero or below is ignored.
        If LinetypeScale.HasValue AndAlso LinetypeScale.Value > 0 Then entity.LinetypeScale = LinetypeScale.Value
        ' The integer is cast to the Lineweight enum as it stands.
        If Lineweight.HasValue Then entity.Lineweight = CType(Lineweight.Value, Lineweight)
        Dim polyline = TryCast(entity, DwgPolyline)
        ' A width of 0 is applied, but a negative width is ignored.
        If polyline IsNot Nothing AndAlso Width.HasValue AndAlso Width.Value >= 0 Then polyline.Width = Width.Value
        Dim plan = TryCast(entity, BridgePlanOutlineEntity)
        If plan IsNot Nothing Then
            ' Fill and hatch apply only to plan outline and cone plan entities. The hatch name is
            ' passed through without trimming.
            If FillColorValue.HasValue Then plan.FillColor = CadColor.FromCompressValue(FillColorValue.Value)
            If Not String.IsNullOrWhiteSpace(HatchPatternName) Then plan.HatchPatternName = HatchPatternName
        End If
        Dim cone = TryCast(entity, BridgeConePlanEntity)
        If cone IsNot Nothing Then
            If FillColorValue.HasValue Then cone.FillColor = CadColor.FromCompressValue(FillColorValue.Value)
            If Not String.IsNullOrWhiteSpace(HatchPatternName) Then cone.HatchPatternName = HatchPatternName
        End If
    End Sub

End Class
