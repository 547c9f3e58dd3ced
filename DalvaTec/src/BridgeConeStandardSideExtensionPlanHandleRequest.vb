' An immutable description of one dropped side-extension handle: the drawing, bridge and cone ids,
' the side, the new world point, the source fingerprint and the start point. The constructor
' checks every input and throws InvalidDataException on bad ids, an unknown side or non-finite
' coordinates. Ids and the fingerprint are stored trimmed, so a request that exists has non-blank
' text and finite points.
Imports System.IO

Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeConeStandardSideExtensionPlanHandleRequest
    Friend ReadOnly Property Drawing As Drawing
    Friend ReadOnly Property BridgeId As String
    Friend ReadOnly Property ConeId As String
    Friend ReadOnly Property Side As BridgeConeStandardSideExtensionSide
    Friend ReadOnly Property WorldPoint As Vector2D
    Friend ReadOnly Property SourceFingerprint As String
    Friend ReadOnly Property OriginalEndpoint As Vector2D

    Friend Sub New(drawing As Drawing,
                   bridgeId As String,
                   coneId As String,
                   side As BridgeConeStandardSideExtensionSide,
                   worldPoint As Vector2D,
                   sourceFingerprint As String,
                   originalEndpoint As Vector2D)

        If drawing Is Nothing Then Throw New ArgumentNullException(NameOf(drawing))
        If String.IsNullOrWhiteSpace(bridgeId) OrElse
           String.IsNullOrWhiteSpace(coneId) OrElse
           String.IsNullOrWhiteSpace(sourceFingerprint) Then
            Throw New InvalidDataException("Идентификаторы перемещения продления откоса не заданы.")
        End If
        ' An enum variable can hold any integer, so values other than Left and Right are rejected
        ' explicitly.
        If side <> BridgeConeStandardSideExtensionSide.Left AndAlso
           side <> BridgeConeStandardSideExtensionSide.Right Then
            Throw New InvalidDataException("Сторона продления откоса задана неверно.")
        End If
        ' NaN or ±Infinity in either coordinate of either point rejects the request.
        If Not IsFinite(worldPoint) OrElse Not IsFinite(originalEndpoint) Then
            Throw New InvalidDataException("Координаты перемещения продления откоса недопустимы.")
        End If

        ' These are the backing fields that Visual Basic generates for the read-only
        ' auto-properties. The constructor is the only place that sets them.
        _Drawing = drawing
        _BridgeId = bridgeId.Trim()
        _ConeId = coneId.Trim()
        _Side = side
        _WorldPoint = worldPoint
        _SourceFingerprint = sourceFingerprint.Trim()
        _OriginalEndpoint = originalEndpoint
    End Sub

    Private Shared Function IsFinite(value As Vector2D) As Boolean
        Return Not Double.IsNaN(value.X) AndAlso
               Not Double.IsInfinity(value.X) AndAlso
               Not Double.IsNaN(value.Y) AndAlso
               Not Double.IsInfinity(value.Y)
    End Function
End Class
