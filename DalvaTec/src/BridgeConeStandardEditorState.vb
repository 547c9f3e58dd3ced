Imports Newtonsoft.Json


''' <summary>
''' Holds one lower tier's height and front slope as raw text; nothing here parses or checks the
''' values.
''' </summary>
Public NotInheritable Class BridgeConeStandardTierEditorRow
    Public Property StandardTierHeight As String = String.Empty
    Public Property StandardTierFrontSlope As String = String.Empty

    ''' <summary>
    ''' A null row or null fields become empty strings, so a clone never holds Nothing.
    ''' </summary>
    Friend Shared Function Clone(value As BridgeConeStandardTierEditorRow) As BridgeConeStandardTierEditorRow
        If value Is Nothing Then
            ' A new row starts with both fields empty, so this is the same result a row of empty
            ' strings would give.
            Return New BridgeConeStandardTierEditorRow()
        End If

        Return New BridgeConeStandardTierEditorRow With {
            .StandardTierHeight = If(value.StandardTierHeight, String.Empty),
            .StandardTierFrontSlope = If(value.StandardTierFrontSlope, String.Empty)
        }
    End Function
End Class


''' <summary>
''' Stores one cone's inputs as text, with each string defaulting to empty rather than Nothing, plus
''' the ordered list of lower tier rows.
''' </summary>
Public NotInheritable Class BridgeConeStandardConeEditorState
    Public Property UpperTierHeight As String = String.Empty
    Public Property MinimumEmbankmentWidth As String = String.Empty
    Public Property AbutmentWidth As String = String.Empty
    Public Property SideSlope As String = String.Empty
    Public Property UpperFrontSlope As String = String.Empty
    Public Property MinimumProjection As String = String.Empty
    Public Property ApproachLength As String = String.Empty
    Public Property SideExtensionEnabled As Boolean
    Public Property LeftExtent As String = String.Empty
    Public Property RightExtent As String = String.Empty
    Public Property LeftReserveLength As String = String.Empty
    Public Property RightReserveLength As String = String.Empty
    Public Property AxisX As String = String.Empty
    Public Property CenterY As String = String.Empty
    Public Property UpperEarthCrestElevation As String = String.Empty
    Public Property GroundElevation As String = String.Empty
    ''' <summary>
    ''' Starts as an empty list; the JSON round trip in the editor state's Clone copies whatever
    ''' this property holds, element by element.
    ''' </summary>
    Public Property LowerTiers As List(Of BridgeConeStandardTierEditorRow) =
        New List(Of BridgeConeStandardTierEditorRow)()
End Class


Public NotInheritable Class BridgeConeStandardEditorState
    ''' <summary>
    ''' Keys are case-sensitive. Lookups must use the exact section key.
    ''' </summary>
    Public Property Cones As Dictionary(Of String, BridgeConeStandardConeEditorState) =
        New Dictionary(Of String, BridgeConeStandardConeEditorState)(StringComparer.Ordinal)

    ''' <summary>
    ''' Gives an independent copy whose Cones dictionary always compares keys ordinally, or an empty
    ''' state for Nothing.
    ''' </summary>
    Public Shared Function Clone(value As BridgeConeStandardEditorState) As BridgeConeStandardEditorState
        If value Is Nothing Then
            Return New BridgeConeStandardEditorState()
        End If

        ' A JSON round trip makes a deep copy, so editing the clone's cones or tier rows
        ' leaves the source unchanged.
        Dim cloned = JsonConvert.DeserializeObject(Of BridgeConeStandardEditorState)(
            JsonConvert.SerializeObject(value))
        ' DeserializeObject returns Nothing when the JSON text is null, so this fallback keeps the
        ' result non-null.
        If cloned Is Nothing Then
            cloned = New BridgeConeStandardEditorState()
        End If
        ' A serialized "Cones": null overwrites the default dictionary with Nothing.
        If cloned.Cones Is Nothing Then
            cloned.Cones = New Dictionary(Of String, BridgeConeStandardConeEditorState)(StringComparer.Ordinal)
        ElseIf Not ReferenceEquals(cloned.Cones.Comparer, StringComparer.Ordinal) Then
            ' Rebuilds the dictionary with the ordinal comparer, keeping the same keys and values,
            ' so "Left" and "left" stay separate keys. ReferenceEquals only matches the exact
            ' StringComparer.Ordinal instance.
            cloned.Cones = New Dictionary(Of String, BridgeConeStandardConeEditorState)(cloned.Cones, StringComparer.Ordinal)
        End If

        ' The caller owns this copy; the source state is not shared with it.
        Return cloned
    End Function
End Class
