' Plain data classes that carry a designed stair's construction settings and its layout through
' Newtonsoft.Json. A configuration object holds up to two construction parameter sets, and a
' layout holds interior nodes and segments, where each segment may list material pieces. Members
' marked to ignore nulls are left out of the written JSON when unset. After each segment is read,
' a deserialization callback fills in absent piece marks, so later code does not meet a null Mark.
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

Public NotInheritable Class BridgeConeStairDesignedConstructionConfigurations
    ''' <summary>
    ''' Either set may be absent: a null set is not written, and it stays Nothing after reading JSON
    ''' that lacks it.
    ''' </summary>
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PrecastConcrete As BridgeConeStairDesignedConstructionParameters
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Steel As BridgeConeStairDesignedConstructionParameters
End Class

''' <summary>
''' None of these inputs has a default, so a value missing from the JSON stays zero, or Nothing for
''' the profile objects.
''' </summary>
Public NotInheritable Class BridgeConeStairDesignedConstructionParameters
    Public Property StepDepth As Double
    Public Property StepThickness As Double
    Public Property TreadKind As BridgeConeStairTreadKind
    Public Property SteelDensity As Double
    Public Property GratingBarWidth As Double
    Public Property GratingBarHeight As Double
    Public Property GratingBarSpacing As Double
    Public Property StringerWidth As Double
    Public Property StringerDepth As Double
    Public Property StringerCount As Integer
    Public Property StringerBearingLength As Double
    Public Property StringerUpperBearingLength As Double
    Public Property StringerLowerBearingLength As Double
    Public Property SteelSeatLength As Double
    Public Property SteelSeatWidth As Double
    Public Property SteelSeatThickness As Double
    Public Property SteelSeatWebThickness As Double
    Public Property SteelSeatClearance As Double
    Public Property StringerProfile As BridgeConeStairSectionParameters
    Public Property PlatformFrameProfile As BridgeConeStairSectionParameters
    Public Property PostProfile As BridgeConeStairSectionParameters
    Public Property HandrailProfile As BridgeConeStairSectionParameters
    Public Property InfillProfile As BridgeConeStairSectionParameters
    Public Property InfillSpacing As Double
End Class

Public NotInheritable Class BridgeConeStairDesignedLayoutParameters
    ''' <summary>
    ''' Both lists start empty, so a layout read without these keys still has empty lists rather
    ''' than Nothing.
    ''' </summary>
    Public Property InteriorNodes As New List(Of BridgeConeStairDesignedLayoutNodeParameters)()
    Public Property Segments As New List(Of BridgeConeStairDesignedLayoutSegmentParameters)()
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property StartWalkingElevation As Double?
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property EndWalkingElevation As Double?
End Class

Public NotInheritable Class BridgeConeStairDesignedLayoutNodeParameters
    Public Property Id As String
    Public Property Station As Double
    Public Property WalkingElevation As Double
End Class

Public NotInheritable Class BridgeConeStairDesignedLayoutSegmentParameters
    Public Property Id As String
    Public Property Kind As BridgeConeStairDesignedSegmentKind
    Public Property Mark As String
    Public Property StepCount As Integer
    Public Property Thickness As Double
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property LandingWidth As Double?
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property MaterialPieces As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)

    <OnDeserialized>
    Private Sub NormalizeMaterialPieceMarks(ByVal context As StreamingContext)
        If Me.MaterialPieces Is Nothing Then
            Return
        End If

        For Each piece In Me.MaterialPieces
            If piece IsNot Nothing AndAlso piece.Mark Is Nothing Then
                piece.Mark = String.Empty
            End If
        Next
    End Sub

End Class

Public NotInheritable Class BridgeConeStairDesignedLandingMaterialPieceParameters
    Public Property Id As String
    Public Property StartOffset As Double
    Public Property Length As Double
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property Mark As String
End Class
