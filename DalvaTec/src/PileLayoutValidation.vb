' Stores a pile layout definition as a PileLayout element in an XML template and checks it, both
' on its own and against the support's other options. PileLayoutXmlCodec.Write and TryRead both
' run PileLayoutValidation.ValidateStoredDefinition, so a definition that fails it is neither
' written nor returned. FormatPlainNumber writes numbers as plain invariant decimals, and
' ParseNumber reads them back with a pattern that accepts exactly that shape. The Try functions
' catch any exception and return False with its message in errorText instead of throwing.
Imports System.Xml

Friend NotInheritable Class PileLayoutValidation
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks that the definition's own fields are in range and throws InvalidOperationException on
    ''' the first failure; Nothing passes and means no layout.
    ''' </summary>
    Friend Shared Sub ValidateStoredDefinition(ByVal value As PileLayoutDefinition)
        If value Is Nothing Then Exit Sub
        If value.Version <> 1 Then Throw New InvalidOperationException("Версия схемы свай не поддерживается.")
        ' Each enum field is tested against every named value because an enum variable can hold
        ' any integer.
        If value.Mode <> PileLayoutMode.Legacy AndAlso value.Mode <> PileLayoutMode.ByIntervals AndAlso value.Mode <> PileLayoutMode.UnderRacks Then Throw New InvalidOperationException("Неизвестный режим размещения свай.")
        If value.PlanReference <> PilePlanReference.SupportHead AndAlso value.PlanReference <> PilePlanReference.Grillage Then Throw New InvalidOperationException("Неизвестная плановая основа схемы свай.")
        If value.ExplicitPlanReference.HasValue AndAlso value.ExplicitPlanReference.Value <> PilePlanReference.SupportHead AndAlso value.ExplicitPlanReference.Value <> PilePlanReference.Grillage Then Throw New InvalidOperationException("Неизвестная явная плановая основа схемы свай.")
        ' NaN and infinity are rejected here so they are never written or accepted from a read.
        If value.FixedTopElevationM.HasValue AndAlso (Double.IsNaN(value.FixedTopElevationM.Value) OrElse Double.IsInfinity(value.FixedTopElevationM.Value)) Then Throw New InvalidOperationException("Отметка верха свай должна быть конечным числом.")
        ' Only interval mode uses the axis diagrams, so only then are both parsed; the results are
        ' discarded, so the calls serve purely as a check.
        If value.Mode = PileLayoutMode.ByIntervals Then
            PileLayoutDiagramParser.Parse(value.AlongAxis)
            PileLayoutDiagramParser.Parse(value.AcrossAxis)
        End If
    End Sub

    ''' <summary>
    ''' Checks the definition against the rack, grillage, preparation and pile-in-rack options. It
    ''' returns True with errorText Nothing when everything is consistent, and otherwise False with
    ''' the message of the first rule that fails, with rules checked in source order.
    ''' </summary>
    Friend Shared Function TryValidateContext(ByVal value As PileLayoutDefinition, ByVal hasRacks As Boolean, ByVal hasGrillage As Boolean, ByVal hasPreparation As Boolean, ByVal pileInRack As Boolean, ByRef errorText As String) As Boolean
        Try
            ValidateStoredDefinition(value)
            ' The stored check accepts Nothing, so this branch is reached only after it passes.
            If value Is Nothing Then
                errorText = Nothing : Return True
            End If
            ' Legacy mode skips every rule below; it fails only when an explicit plan reference is
            ' combined with embedding piles in racks.
            If value.Mode = PileLayoutMode.Legacy Then
                If value.ExplicitPlanReference.HasValue AndAlso pileInRack Then Throw New InvalidOperationException("Для заделки свай в стойки выберите режим «Под стойками».")
                errorText = Nothing : Return True
            End If
            If value.Mode = PileLayoutMode.UnderRacks AndAlso Not hasRacks Then Throw New InvalidOperationException("Для размещения свай под стойками необходимо включить стойки.")
            ' These two rules apply to both ByIntervals and UnderRacks modes.
            If hasGrillage AndAlso pileInRack Then Throw New InvalidOperationException("Заделка свай в стойки несовместима с ростверком.")
            If hasPreparation AndAlso Not hasGrillage Then Throw New InvalidOperationException("Подготовку можно включить только вместе с ростверком.")
            If value.Mode = PileLayoutMode.ByIntervals Then
                If pileInRack Then Throw New InvalidOperationException("Для размещения по интервалам отключите заделку свай в стойки.")
                ' Without a grillage, the pile tops need a fixed elevation; with a grillage, it
                ' may be absent.
                If Not hasGrillage AndAlso Not value.FixedTopElevationM.HasValue Then Throw New InvalidOperationException("Укажите конечную отметку верха свай.")
            End If
            errorText = Nothing : Return True
        Catch ex As Exception
            errorText = ex.Message : Return False
        End Try
    End Function
End Class

''' <summary>
''' Converts a PileLayoutDefinition to and from a PileLayout XML element, and reads boolean flags
''' from the template's Properties section.
''' </summary>
Friend NotInheritable Class PileLayoutXmlCodec
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Validation runs before the first WriteStartElement, so an invalid definition throws without
    ''' leaving a half-written element. A Nothing value writes nothing, and TryRead reads that back
    ''' as Nothing.
    ''' </summary>
    Friend Shared Sub Write(ByVal writer As XmlWriter, ByVal value As PileLayoutDefinition)
        If writer Is Nothing Then Throw New ArgumentNullException("writer")
        If value Is Nothing Then Exit Sub
        PileLayoutValidation.ValidateStoredDefinition(value)
        writer.WriteStartElement("PileLayout")
        ' Enum names are written as text to match the literal cases in ParseMode and
        ' ParseReference; Version uses invariant culture so that it reads back as "1".
        writer.WriteAttributeString("Version", value.Version.ToString(Globalization.CultureInfo.InvariantCulture)) : writer.WriteAttributeString("Mode", value.Mode.ToString())
        ' ExplicitPlanReference is omitted when unset, and TryRead leaves it unset when the
        ' attribute is missing.
        writer.WriteAttributeString("PlanReference", value.PlanReference.ToString()) : If value.ExplicitPlanReference.HasValue Then writer.WriteAttributeString("ExplicitPlanReference", value.ExplicitPlanReference.Value.ToString())
        If value.FixedTopElevationM.HasValue Then writer.WriteAttributeString("FixedTopElevationM", FormatPlainNumber(value.FixedTopElevationM.Value))
        ' Both axis elements are always written because TryRead requires exactly one of each.
        WriteAxis(writer, "AlongAxis", value.AlongAxis)
        WriteAxis(writer, "AcrossAxis", value.AcrossAxis)
        writer.WriteEndElement()
    End Sub

    Private Shared Sub WriteAxis(ByVal writer As XmlWriter, ByVal elementName As String, ByVal value As PileLayoutAxisDefinition)
        ' A Nothing axis is written as a newly constructed axis, so it reads back as a non-Nothing
        ' axis.
        Dim item As PileLayoutAxisDefinition = If(value, New PileLayoutAxisDefinition())
        writer.WriteStartElement(elementName)
        writer.WriteAttributeString("Mode", item.Mode.ToString())
        ' Skipping the attribute for Nothing, while still writing an empty string, lets ReadAxis
        ' restore Nothing and an empty string separately.
        If item.DiagramMm IsNot Nothing Then writer.WriteAttributeString("DiagramMm", item.DiagramMm)
        writer.WriteAttributeString("SingleOffsetMm", FormatPlainNumber(item.SingleOffsetMm))
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' The output has no exponent, no plus sign and a period as separator, which is the shape
    ''' ParseNumber's pattern accepts, so written values read back.
    ''' </summary>
    Friend Shared Function FormatPlainNumber(ByVal value As Double) As String
        ' Round-trip digits, expanded to a plain decimal without an exponent.
        Dim text As String = value.ToString("R", Globalization.CultureInfo.InvariantCulture)
        Dim e As Integer = text.IndexOf("E"c)
        If e < 0 Then Return text
        ' AllowLeadingSign lets the exponent text carry a sign, as in "+20" or "-05".
        Dim exponent As Integer = Integer.Parse(text.Substring(e + 1), Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture)
        Dim mantissa As String = text.Substring(0, e)
        Dim negative As Boolean = mantissa.StartsWith("-", StringComparison.Ordinal)
        If negative Then mantissa = mantissa.Substring(1)
        Dim point As Integer = mantissa.IndexOf("."c)
        If point < 0 Then point = mantissa.Length
        Dim digits As String = mantissa.Replace(".", String.Empty)
        ' position is where the decimal point lands within digits after it is shifted by the
        ' exponent.
        Dim position As Integer = point + exponent
        Dim result As String
        ' Example: for 1.5E-05, mantissa is "1.5", point is 1, digits is "15" and position is -4,
        ' so the result is "0." plus four zeros plus "15", giving 0.000015.
        If position <= 0 Then
            result = "0." & New String("0"c, -position) & digits
        ElseIf position >= digits.Length Then
            result = digits & New String("0"c, position - digits.Length)
        Else
            result = digits.Substring(0, position) & "." & digits.Substring(position)
        End If
        Return If(negative, "-", String.Empty) & result
    End Function

    ''' <summary>
    ''' Only direct children of root named PileLayout count. If there are none, the function returns
    ''' True with value Nothing. On failure, value is left unassigned.
    ''' </summary>
    Friend Shared Function TryRead(ByVal root As XmlElement, ByRef value As PileLayoutDefinition, ByRef errorText As String) As Boolean
        Try
            If root Is Nothing Then Throw New InvalidOperationException("Не найден корневой элемент шаблона опоры.")
            Dim blocks As New List(Of XmlElement)()
            For Each child As XmlNode In root.ChildNodes
                If child.NodeType = XmlNodeType.Element AndAlso child.Name = "PileLayout" Then blocks.Add(DirectCast(child, XmlElement))
            Next
            If blocks.Count = 0 Then value = Nothing : errorText = Nothing : Return True
            If blocks.Count <> 1 Then Throw New InvalidOperationException("Шаблон содержит несколько разделов PileLayout.")
            Dim node As XmlElement = blocks(0)
            ' Version is compared as the exact string "1", so forms such as "01" or " 1" are
            ' rejected.
            If node.GetAttribute("Version") <> "1" Then Throw New InvalidOperationException("Версия схемы свай не поддерживается.")
            Dim mode As PileLayoutMode = ParseMode(node.GetAttribute("Mode"))
            ' A missing PlanReference defaults to SupportHead, while a missing Mode reads as an
            ' empty string, which ParseMode rejects.
            Dim reference As PilePlanReference = ParseReference(If(node.HasAttribute("PlanReference"), node.GetAttribute("PlanReference"), "SupportHead"))
            Dim explicitReference As PilePlanReference? = Nothing
            If node.HasAttribute("ExplicitPlanReference") Then explicitReference = ParseReference(node.GetAttribute("ExplicitPlanReference"))
            Dim along As List(Of XmlElement) = DirectChildren(node, "AlongAxis")
            Dim across As List(Of XmlElement) = DirectChildren(node, "AcrossAxis")
            ' Each axis must appear exactly once as a direct child; a duplicate or a missing axis
            ' fails.
            If along.Count <> 1 OrElse across.Count <> 1 Then Throw New InvalidOperationException("Схема свай должна содержать ровно по одному описанию каждой оси.")
            Dim parsed As New PileLayoutDefinition() With {.Version = 1, .Mode = mode, .PlanReference = reference, .ExplicitPlanReference = explicitReference, .AlongAxis = ReadAxis(along(0)), .AcrossAxis = ReadAxis(across(0))}
            If node.HasAttribute("FixedTopElevationM") Then parsed.FixedTopElevationM = ParseNumber(node.GetAttribute("FixedTopElevationM"), "отметка верха свай")
            ' The stored check then catches what the parsers do not, such as interval diagrams
            ' that fail to parse.
            PileLayoutValidation.ValidateStoredDefinition(parsed)
            value = parsed : errorText = Nothing : Return True
        Catch ex As Exception
            errorText = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the Field attribute of root/Properties/elementName as a boolean. A missing Properties
    ''' section or element leaves value at defaultValue and succeeds, while a duplicate, a missing
    ''' Field or unparsable text fails.
    ''' </summary>
    Friend Shared Function TryReadBooleanProperty(ByVal root As XmlElement, ByVal elementName As String, ByVal defaultValue As Boolean, ByRef value As Boolean, ByRef errorText As String) As Boolean
        Try
            value = defaultValue
            If root Is Nothing Then Throw New InvalidOperationException("Не найден корневой элемент шаблона опоры.")
            Dim propertyRoots As List(Of XmlElement) = DirectChildren(root, "Properties")
            If propertyRoots.Count = 0 Then errorText = Nothing : Return True
            If propertyRoots.Count <> 1 Then Throw New InvalidOperationException("Шаблон содержит несколько разделов Properties.")
            Dim nodes As List(Of XmlElement) = DirectChildren(propertyRoots(0), elementName)
            If nodes.Count = 0 Then errorText = Nothing : Return True
            If nodes.Count <> 1 OrElse Not nodes(0).HasAttribute("Field") OrElse Not Boolean.TryParse(nodes(0).GetAttribute("Field"), value) Then Throw New InvalidOperationException("Неверное логическое значение параметра " & elementName & ".")
            errorText = Nothing : Return True
        Catch ex As Exception
            errorText = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' Names are compared through Name, the qualified name including any prefix; deeper descendants
    ''' are ignored.
    ''' </summary>
    Private Shared Function DirectChildren(ByVal parent As XmlElement, ByVal elementName As String) As List(Of XmlElement)
        Dim result As New List(Of XmlElement)()
        For Each child As XmlNode In parent.ChildNodes
            If child.NodeType = XmlNodeType.Element AndAlso child.Name = elementName Then result.Add(DirectCast(child, XmlElement))
        Next
        Return result
    End Function

    Private Shared Function ReadAxis(ByVal node As XmlElement) As PileLayoutAxisDefinition
        ' DiagramMm is Nothing when the attribute is absent and an empty string when it is present
        ' but empty.
        Dim axis As New PileLayoutAxisDefinition() With {.Mode = ParseAxisMode(node.GetAttribute("Mode")), .DiagramMm = If(node.HasAttribute("DiagramMm"), node.GetAttribute("DiagramMm"), Nothing)}
        ' When the attribute is absent, SingleOffsetMm keeps the value the axis constructor gives
        ' it.
        If node.HasAttribute("SingleOffsetMm") Then axis.SingleOffsetMm = ParseNumber(node.GetAttribute("SingleOffsetMm"), "смещение одиночной сваи")
        Return axis
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive, so the text must equal the enum names that Write
    ''' emits.
    ''' </summary>
    Private Shared Function ParseMode(ByVal value As String) As PileLayoutMode
        Select Case value
            Case "Legacy" : Return PileLayoutMode.Legacy
            Case "ByIntervals" : Return PileLayoutMode.ByIntervals
            Case "UnderRacks" : Return PileLayoutMode.UnderRacks
            Case Else : Throw New InvalidOperationException("Неизвестный режим схемы свай.")
        End Select
    End Function

    Private Shared Function ParseAxisMode(ByVal value As String) As PileLayoutAxisMode
        Select Case value
            Case "Intervals" : Return PileLayoutAxisMode.Intervals
            Case "Single" : Return PileLayoutAxisMode.Single
            Case Else : Throw New InvalidOperationException("Неизвестный режим разметки оси свай.")
        End Select
    End Function

    Private Shared Function ParseReference(ByVal value As String) As PilePlanReference
        Select Case value
            Case "SupportHead" : Return PilePlanReference.SupportHead
            Case "Grillage" : Return PilePlanReference.Grillage
            Case Else : Throw New InvalidOperationException("Неизвестная плановая основа схемы свай.")
        End Select
    End Function

    ''' <summary>
    ''' The pattern allows an optional leading minus and digits with an optional period, such as
    ''' "-12", "3." or ".5". It rejects plus signs, exponents, spaces and commas before TryParse
    ''' runs, and the result must also be finite.
    ''' </summary>
    Private Shared Function ParseNumber(ByVal value As String, ByVal caption As String) As Double
        Dim result As Double
        If Not System.Text.RegularExpressions.Regex.IsMatch(If(value, String.Empty), "^-?(?:[0-9]+(?:\.[0-9]*)?|\.[0-9]+)$", System.Text.RegularExpressions.RegexOptions.CultureInvariant) OrElse Not Double.TryParse(value, Globalization.NumberStyles.AllowLeadingSign Or Globalization.NumberStyles.AllowDecimalPoint, Globalization.CultureInfo.InvariantCulture, result) OrElse Double.IsNaN(result) OrElse Double.IsInfinity(result) Then Throw New InvalidOperationException("Неверное числовое значение: " & caption & ".")
        Return result
    End Function
End Class
