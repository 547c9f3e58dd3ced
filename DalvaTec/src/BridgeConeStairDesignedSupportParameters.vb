''' <summary>
''' Data holder, without logic, for one designed support: placement on a host segment by station and
''' offset, an elevation datum and reference level, footing bottom and top sizes, an optional post
''' with its section, and base plate sizes.
''' </summary>
Public NotInheritable Class BridgeConeStairDesignedSupportParameters
  Property Id As String
  Property HostSegmentId As String
  Property RelativeStation As Double
  Property LateralOffset As Double
  Property Mark As String
  Property ElevationDatum As BridgeConeStairDesignedSupportDatum
  Property ReferenceElevation As Double
  Property FootingBottomOffset As Double
  Property FootingHeight As Double
  Property FootingBottomLength As Double
  Property FootingBottomWidth As Double
  Property FootingTopLength As Double
  Property FootingTopWidth As Double
  Property HasPost As Boolean
  Property PostHeight As Double
  Property PostSection As BridgeConeStairSectionParameters
  Property BasePlateLength As Double
  Property BasePlateWidth As Double
  Property BasePlateThickness As Double
End Class
