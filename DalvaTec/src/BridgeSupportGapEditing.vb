''' <summary>
''' Чистые правила редактирования промежутков у промежуточных опор.
''' </summary>
Friend NotInheritable Class BridgeSupportGapEditing

    Private Sub New()

    End Sub

    ''' <summary>
    ''' True for support numbers 2 through spanCount inclusive; with spanCount 3, supports 2 and 3
    ''' qualify and 1 and 4 do not.
    ''' </summary>
    Friend Shared Function IsIntermediateSupport(supportNumber As Integer, spanCount As Integer) As Boolean
        Return supportNumber >= 2 AndAlso supportNumber <= spanCount
    End Function

    ''' <summary>
    ''' Input is in millimetres and the pillar stores the value divided by 1000. Only the chosen
    ''' side is replaced, and only when it differs from the stored value times 1000. Returns True
    ''' when any of the three pillar values changed.
    ''' </summary>
    Friend Shared Function ApplyGap(pillar As Pillar, side As BridgeSupportGapSide, millimeters As Double) As Boolean
        If pillar Is Nothing Then
            Throw New ArgumentNullException(NameOf(pillar))
        End If

        If Double.IsNaN(millimeters) OrElse Double.IsInfinity(millimeters) OrElse millimeters < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(millimeters))
        End If

        Dim leftGap = pillar.Clearence
        Dim rightGap = pillar.RightClearence

        Select Case side
            Case BridgeSupportGapSide.Left
                If millimeters <> pillar.Clearence * 1000.0 Then
                    leftGap = millimeters / 1000.0
                End If
            Case BridgeSupportGapSide.Right
                If millimeters <> pillar.RightClearence * 1000.0 Then
                    rightGap = millimeters / 1000.0
                End If
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(side))
        End Select

        ' A right gap of 0 is treated as unset and takes the left value. Example: setting Left to
        ' 50 with RightClearence 0 gives 0.05 on both sides and MinClearence 0.05.
        If rightGap = 0 Then
            rightGap = leftGap
        End If

        Dim minGap = Math.Min(leftGap, rightGap)
        ' When the three values already match, nothing is written and False lets the caller skip a
        ' rebuild.
        If pillar.Clearence = leftGap AndAlso
           pillar.RightClearence = rightGap AndAlso
           pillar.MinClearence = minGap Then
            Return False
        End If

        pillar.Clearence = leftGap
        pillar.RightClearence = rightGap
        pillar.MinClearence = minGap
        Return True
    End Function

    ''' <summary>
    ''' leftAtStart tells which end of the axis line belongs to the left side; Right always gets the
    ''' opposite end.
    ''' </summary>
    Friend Shared Function ResolveEndpoint(
        axis As Topomatic.Dwg.Entities.DwgLine,
        leftAtStart As Boolean,
        side As BridgeSupportGapSide) As Topomatic.Cad.Foundation.Vector3D
        If axis Is Nothing Then
            Throw New ArgumentNullException(NameOf(axis))
        End If

        Select Case side
            Case BridgeSupportGapSide.Left
                Return If(leftAtStart, axis.StartPoint, axis.EndPoint)
            Case BridgeSupportGapSide.Right
                Return If(leftAtStart, axis.EndPoint, axis.StartPoint)
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(side))
        End Select
    End Function
End Class
