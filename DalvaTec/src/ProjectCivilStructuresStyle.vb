Imports System.Globalization
Imports System.Xml.Linq
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' Applies the project style template to generated entities. The template is an XML file:
''' <code>
''' &lt;ProjectStyles&gt;
'''   &lt;Collection Name="Искусственные сооружения"&gt;
'''     &lt;Group Name="Балки мостовых сооружений"&gt;
'''       &lt;Style Type="Полилиния" Name="Участок омоноличивания балок (верх контура)"
'''              Layer="ИССО-П_Балки" Color="3" Linetype="Continuous" Lineweight="20" LinetypeScale="1"/&gt;
''' </code>
''' Every attribute of a style but Type and Name is optional; an absent one leaves the entity's
''' own value. Names are compared without case.
''' </summary>
Public Class ProjectCivilStructuresStyle

    ''' <summary>Kind of entity a style is written for.</summary>
    Public Enum typeEntity
        Линия = 0
        Полилиния = 1
        Модель = 2
    End Enum

    Private ReadOnly drawing As Drawing
    Private layerName As String
    Private colorIndex As Integer?
    Private linetypeName As String
    Private weightCode As Integer?
    Private linetypeScale As Double?
    Private loaded As Boolean

    Public Sub New(drawing As Drawing)
        Me.drawing = drawing
    End Sub

    ''' <summary>
    ''' Reads the named style of the kind from the collection and group of the template. A
    ''' missing file or style leaves no style, so setObjectStyle(entity) then changes nothing.
    ''' </summary>
    Public Sub setObjectStyle(templateXml As String, collection As String, group As String, kind As typeEntity, styleName As String)
        loaded = False
        layerName = Nothing
        colorIndex = Nothing
        linetypeName = Nothing
        weightCode = Nothing
        linetypeScale = Nothing
        If String.IsNullOrWhiteSpace(templateXml) OrElse Not IO.File.Exists(templateXml) Then Return

        Dim document As XDocument = XDocument.Load(templateXml)
        If document.Root Is Nothing Then Return
        Dim style As XElement =
            document.Root.Elements("Collection").Where(Function(item) NameIs(item, collection)).
                SelectMany(Function(item) item.Elements("Group")).Where(Function(item) NameIs(item, group)).
                SelectMany(Function(item) item.Elements("Style")).
                FirstOrDefault(Function(item) NameIs(item, styleName) AndAlso
                                              String.Equals(Attribute(item, "Type"), kind.ToString(), StringComparison.OrdinalIgnoreCase))
        If style Is Nothing Then Return

        layerName = Attribute(style, "Layer")
        Dim number As Integer
        If Integer.TryParse(Attribute(style, "Color"), NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then colorIndex = number
        linetypeName = Attribute(style, "Linetype")
        If Integer.TryParse(Attribute(style, "Lineweight"), NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then weightCode = number
        Dim scale As Double
        If Double.TryParse(Attribute(style, "LinetypeScale"), NumberStyles.Float, CultureInfo.InvariantCulture, scale) AndAlso scale > 0.0 Then linetypeScale = scale
        loaded = True
    End Sub

    ''' <summary>
    ''' Gives the entity the style read last: its layer (created in the drawing when missing),
    ''' colour index, linetype, lineweight and linetype scale.
    ''' </summary>
    Public Sub setObjectStyle(entity As DwgEntity)
        If entity Is Nothing OrElse Not loaded Then Return
        If drawing IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(layerName) Then
            Dim layer As DwgLayer = FuncStyles.getLayerDwgByName(drawing, layerName)
            If layer Is Nothing Then layer = FuncStyles.CreateLayerDwg(drawing, layerName, If(colorIndex, 7), If(linetypeName, "Continuous"), If(weightCode, 20), True)
            If layer IsNot Nothing Then entity.Layer = layer
        End If
        If colorIndex.HasValue Then entity.Color = New CadColor(colorIndex.Value)
        If drawing IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(linetypeName) Then
            Dim linetype As DwgLinetype = Nothing
            If drawing.Linetypes.Names.TryGetValue(linetypeName, linetype) AndAlso linetype IsNot Nothing Then entity.Linetype = linetype
        End If
        If weightCode.HasValue AndAlso [Enum].IsDefined(GetType(Lineweight), weightCode.Value) Then entity.Lineweight = CType(weightCode.Value, Lineweight)
        If linetypeScale.HasValue Then entity.LinetypeScale = linetypeScale.Value
    End Sub

    Private Shared Function NameIs(element As XElement, name As String) As Boolean
        Return String.Equals(Attribute(element, "Name"), If(name, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Attribute(element As XElement, name As String) As String
        Dim value = element.Attributes().FirstOrDefault(Function(item) String.Equals(item.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
        Return If(value Is Nothing, Nothing, value.Value.Trim())
    End Function

End Class
