' Declares the delegate signatures that this control's events use, split into a plan group and a
' section group. The plan delegates are Public and pass either a screen point or an Integer kind
' with a BridgeConeDesignPoint. The section delegates are Friend and identify a handle by kind,
' stable id, station and walking elevation, or request an edit by id.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

    ''' <summary>
    ''' Only the plan click passes a screen Point; the plan drag delegates pass a
    ''' BridgeConeDesignPoint instead.
    ''' </summary>
    Public Delegate Sub PlanClickEventHandler(ByVal screenPoint As Point)
    ''' <summary>
    ''' Plan drag cancel passes no arguments, unlike the section cancel, which repeats the full
    ''' handle data.
    ''' </summary>
    Public Delegate Sub PlanDragCancelledEventHandler()
    Public Delegate Sub PlanDragFinishedEventHandler(ByVal kind As Integer, ByVal localPoint As BridgeConeDesignPoint)
    Public Delegate Sub PlanDragMovedEventHandler(ByVal kind As Integer, ByVal localPoint As BridgeConeDesignPoint)
    Public Delegate Sub PlanDragStartedEventHandler(ByVal kind As Integer, ByVal localPoint As BridgeConeDesignPoint)

    ''' <summary>
    ''' The click and all four drag delegates share this parameter list, so one handler method can
    ''' serve any of them.
    ''' </summary>
    Friend Delegate Sub SectionHandleClickedEventHandler(ByVal kind As BridgeConeStairProfileHandleKind, ByVal stableId As String, ByVal station As Double, ByVal walkingElevation As Double)
    Friend Delegate Sub SectionDragStartedEventHandler(ByVal kind As BridgeConeStairProfileHandleKind, ByVal stableId As String, ByVal station As Double, ByVal walkingElevation As Double)
    Friend Delegate Sub SectionDragMovedEventHandler(ByVal kind As BridgeConeStairProfileHandleKind, ByVal stableId As String, ByVal station As Double, ByVal walkingElevation As Double)
    Friend Delegate Sub SectionDragFinishedEventHandler(ByVal kind As BridgeConeStairProfileHandleKind, ByVal stableId As String, ByVal station As Double, ByVal walkingElevation As Double)
    Friend Delegate Sub SectionDragCancelledEventHandler(ByVal kind As BridgeConeStairProfileHandleKind, ByVal stableId As String, ByVal station As Double, ByVal walkingElevation As Double)
    Friend Delegate Sub SectionCreateEditableRequestedEventHandler()
    ''' <summary>
    ''' Landing insertion names a node by string id plus a side, while node insertion names a flight
    ''' by id and a position.
    ''' </summary>
    Friend Delegate Sub SectionInsertLandingRequestedEventHandler(ByVal nodeId As String, ByVal side As BridgeConeStairLandingInsertionSide)
    Friend Delegate Sub SectionInsertNodeRequestedEventHandler(ByVal flightId As String, ByVal station As Double, ByVal walkingElevation As Double)
End Class
