' Derives a case-insensitive identity string for a bridge structure element from its bridge id,
' classifier, object type and key parameters. The object type is first reduced to a logical kind
' by substring matching. The kind then decides which parameters are required, which fall back to
' "0", and in what order they are appended. Values are trimmed, lowercased and formatted with the
' invariant culture, then joined with "|". A missing required piece yields an empty string rather
' than a partial key.
Option Strict On
Option Explicit On

Friend NotInheritable Class BridgeSectionSourceIdentity
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example: bridge " B1 ", classifier "Main" and type "SiteBeamModel" with NumberProlet 2 and
    ''' NumberRow 3 give "b1|main|beam|2|3". An empty bridge id or type gives an empty string, while
    ''' an empty classifier stays as an empty field.
    ''' </summary>
    Friend Shared Function BuildCanonicalKey(bridgeId As String, classObject As String,
                                             objectType As String,
                                             parameters As IDictionary(Of String, Object)) As String
        Dim bridge = (If(bridgeId, String.Empty)).Trim().ToLowerInvariant()
        Dim classifier = (If(classObject, String.Empty)).Trim().ToLowerInvariant()
        Dim kind = LogicalKind(objectType)
        If bridge.Length = 0 OrElse kind.Length = 0 Then Return String.Empty

        Dim values As New List(Of String) From {bridge, classifier, kind}
        Select Case kind
            Case "deck-layer", "deck-slab"
                If Not AddRequiredValue(values, parameters, "IdElement") Then Return String.Empty
            Case "beam"
                If Not AddRequiredValue(values, parameters, "NumberProlet") OrElse
                   Not AddRequiredValue(values, parameters, "NumberRow") Then Return String.Empty
            Case "beam-monolith"
                If Not AddRequiredValue(values, parameters, "NumberProlet") OrElse
                   Not AddRequiredValue(values, parameters, "NumberRow") Then Return String.Empty
                ' Cell, type and end position are appended only when MonolithType canonicalises to
                ' exactly "2". Any other or absent type keeps the plain span-and-row key.
                If ParameterEquals(parameters, "MonolithType", "2") AndAlso
                   (Not AddRequiredValue(values, parameters, "CellId") OrElse
                    Not AddRequiredValue(values, parameters, "MonolithType") OrElse
                    Not AddRequiredValue(values, parameters, "EndPosition")) Then Return String.Empty
            Case "transition-slab"
                ' The second field uses Part when present and non-null, otherwise IdElement.
                If Not AddRequiredValue(values, parameters, "PanelId") OrElse
                   Not AddRequiredValue(values, parameters, "Part", "IdElement") Then Return String.Empty
            Case "edge-console"
                If Not AddRequiredValue(values, parameters, "ConsoleId") OrElse
                   Not AddRequiredValue(values, parameters, "Part") Then Return String.Empty
            Case "bridge-fence"
                If Not AddRequiredValue(values, parameters, "FenceId") OrElse
                   Not AddRequiredValue(values, parameters, "Part", "IdElement") Then Return String.Empty
            Case "bridge-cone"
                ' The cone's IdElement must also not canonicalise to an empty string, whereas
                ' other kinds accept empty values.
                If Not AddRequiredValue(values, parameters, "IdElement") OrElse
                   values(values.Count - 1).Length = 0 Then Return String.Empty
            Case "pillar"
                If Not AddRequiredValue(values, parameters, "Number", "NumberPillar") Then Return String.Empty
            Case "subfermenter"
                If Not AddRequiredValue(values, parameters, "NumberPillar") Then Return String.Empty
                ' The sub-pillar number falls back to "0", so the field count stays the same
                ' whether or not it is set.
                AddOptionalValue(values, parameters, "0", "NumberSubPillar", "NumberSubPillars")
                If Not AddRequiredValue(values, parameters, "NumberProlet", "NumberColumn") OrElse
                   Not AddRequiredValue(values, parameters, "NumberRow") Then Return String.Empty
            Case "rack"
                If Not AddRequiredValue(values, parameters, "NumberPillar") Then Return String.Empty
                AddOptionalValue(values, parameters, "0", "NumberSubPillar", "NumberSubPillars")
                If Not AddRequiredValue(values, parameters, "NumberRack", "Number") Then Return String.Empty
            Case "pile"
                If Not AddRequiredValue(values, parameters, "NumberPillar") Then Return String.Empty
                AddOptionalValue(values, parameters, "0", "NumberSubPillar", "NumberSubPillars")
                If Not AddRequiredValue(values, parameters, "NumberColumn") OrElse
                   Not AddRequiredValue(values, parameters, "NumberRow") Then Return String.Empty
            Case Else
                ' Unlisted kinds, including raw type text returned for unknown types, need only
                ' the pillar number plus one optional field from NumberSubPillar, NumberSubPillars
                ' or Number.
                If Not AddRequiredValue(values, parameters, "NumberPillar") Then Return String.Empty
                AddOptionalValue(values, parameters, "0", "NumberSubPillar", "NumberSubPillars", "Number")
        End Select

        Return String.Join("|", values)
    End Function

    ''' <summary>
    ''' Invalid or unparsable KeyParameter JSON is ignored and leaves an empty case-insensitive
    ''' dictionary. IdElement is then always set from the element itself, overriding any JSON value.
    ''' IdStructure and Name serve as bridge id and object type.
    ''' </summary>
    Friend Shared Function BuildCanonicalKey(data As StructureElement) As String
        If data Is Nothing Then Return String.Empty
        Dim parameters As IDictionary(Of String, Object) =
            New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        If FuncJson.IsValidJson(data.KeyParameter) Then
            Try
                Dim raw = FuncJson.ParseJsonToDictionary(data.KeyParameter)
                If raw IsNot Nothing Then parameters = raw
            Catch
            End Try
        End If
        parameters("IdElement") = data.IdElement
        Return BuildCanonicalKey(data.IdStructure, data.ClassObject.ToString(), data.Name.ToString(), parameters)
    End Function

    ''' <summary>
    ''' Order matters: specific names are tested before the generic substrings inside them, such as
    ''' "sitemonolitbeam" before "beam". "pillar" maps to pillar only when "beam" is absent.
    ''' Unmatched types come back trimmed and lowercased.
    ''' </summary>
    Friend Shared Function LogicalKind(objectType As String) As String
        Dim type = (If(objectType, String.Empty)).Trim().ToLowerInvariant()
        If type.Contains("bridgedecklayermodel") Then Return "deck-layer"
        If type.Contains("bridgedeckslabmodel") Then Return "deck-slab"
        If type.Contains("sitemonolitbeam") OrElse type.Contains("sitebeammonolit") Then Return "beam-monolith"
        If type.Contains("transitionslab") Then Return "transition-slab"
        If type.Contains("bridgeedgeconsole") Then Return "edge-console"
        If type.Contains("bridgefence") Then Return "bridge-fence"
        If type.Contains("bridgeconedesign") Then Return "bridge-cone"
        If type.Contains("sitemonolitpillar") OrElse type.Contains("sitepillarmonolit") Then Return "pillar-monolith"
        If type.Contains("subferment") Then Return "subfermenter"
        If type.Contains("grillage") Then Return "grillage"
        If type.Contains("preparation") Then Return "preparation"
        If type.Contains("cabinetwall") Then Return "cabinet-wall"
        If type.Contains("leftpostcard") Then Return "left-postcard"
        If type.Contains("rightpostcard") Then Return "right-postcard"
        If type.Contains("lefthand") Then Return "left-hand"
        If type.Contains("righthand") Then Return "right-hand"
        If type.Contains("icecutter") Then Return "icecutter"
        If type.Contains("nozzle") Then Return "nozzle"
        If type.Contains("rigel") Then Return "rigel"
        If type.Contains("rack") Then Return "rack"
        If type.Contains("pile") Then Return "pile"
        If type.Contains("pillar") AndAlso Not type.Contains("beam") Then Return "pillar"
        If type.Contains("beam") Then Return "beam"
        If type.Contains("bridge") Then Return "bridge"
        Return type
    End Function

    ''' <summary>
    ''' Tries the names in order and takes the first whose key matches with a non-null value, so a
    ''' key holding a null value falls through to the next name. On success it appends the canonical
    ''' value and returns True. Otherwise it appends nothing and returns False.
    ''' </summary>
    Private Shared Function AddRequiredValue(values As IList(Of String),
                                             parameters As IDictionary(Of String, Object),
                                             ParamArray names() As String) As Boolean
        Dim value As Object = Nothing
        If parameters IsNot Nothing Then
            For Each name In names
                ' Scanning entries makes the match case-insensitive whatever comparer the
                ' dictionary uses.
                For Each item In parameters
                    If String.Equals(item.Key, name, StringComparison.OrdinalIgnoreCase) Then
                        value = item.Value
                        Exit For
                    End If
                Next
                If value IsNot Nothing Then Exit For
            Next
        End If
        If value Is Nothing Then Return False
        values.Add(CanonicalValue(value))
        Return True
    End Function

    ''' <summary>
    ''' The first matching key decides: its canonical text is compared ordinally, and a null value
    ''' gives False.
    ''' </summary>
    Private Shared Function ParameterEquals(parameters As IDictionary(Of String, Object),
                                            name As String,
                                            expected As String) As Boolean
        If parameters Is Nothing Then Return False
        For Each item In parameters
            If String.Equals(item.Key, name, StringComparison.OrdinalIgnoreCase) Then
                Return item.Value IsNot Nothing AndAlso
                       String.Equals(CanonicalValue(item.Value), expected, StringComparison.Ordinal)
            End If
        Next
        Return False
    End Function

    Private Shared Sub AddOptionalValue(values As IList(Of String),
                                        parameters As IDictionary(Of String, Object),
                                        defaultValue As String,
                                        ParamArray names() As String)
        ' A scratch list lets the required-value lookup be reused, so only the found value or the
        ' default is appended.
        Dim scratch As New List(Of String)
        If AddRequiredValue(scratch, parameters, names) Then
            values.Add(scratch(0))
        Else
            values.Add(defaultValue)
        End If
    End Sub

    ''' <summary>
    ''' The invariant culture makes numbers format alike on any machine, so 1.5 becomes "1.5" rather
    ''' than a comma form. Callers pass only non-null values.
    ''' </summary>
    Private Shared Function CanonicalValue(value As Object) As String
        If TypeOf value Is IFormattable Then
            Return CType(value, IFormattable).ToString(Nothing, System.Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
        End If
        Return value.ToString().Trim().ToLowerInvariant()
    End Function
End Class
