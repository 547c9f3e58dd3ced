' Subtracts a list of closed obstacle solids from a subject solid, one after another, and reports
' the gross, net and removed volume. Apply copies the subject. For each obstacle whose bounding
' box overlaps the current remainder, it moves both shells by the remainder's box center,
' intersects and subtracts them, checks that the volume before equals intersection plus
' difference, and moves the difference back. Volumes come from ShellVolume through PositiveVolume
' and ValidatedVolume, which reject open, non-manifold, zero or non-finite solids. Shells are
' flipped to a positive signed volume before each Boolean step. If an obstacle consumes the whole
' subject, the loop ends with a null remaining shell and a net volume of zero.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep

''' <summary>
''' Immutable outcome of Apply; RemainingShell is Nothing when the obstacles consumed the whole
''' subject.
''' </summary>
Friend NotInheritable Class BridgeConeSolidSubtractionResult

    Public ReadOnly Property RemainingShell As Shell
    Public ReadOnly Property GrossVolume As Double
    Public ReadOnly Property NetVolume As Double
    Public ReadOnly Property RemovedVolume As Double

    Friend Sub New(
                    ByVal remainingShell As Shell,
                    ByVal grossVolume As Double,
                    ByVal netVolume As Double)

        Me.RemainingShell = remainingShell
        Me.GrossVolume = grossVolume
        Me.NetVolume = netVolume
        ' Derived once from the two inputs; for example, gross 100 and net 70 give a removed
        ' volume of 30.
        Me.RemovedVolume = grossVolume - netVolume
    End Sub

End Class

Friend NotInheritable Class BridgeConeSolidSubtraction

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Obstacles are processed in list order, each against the remainder left by the previous ones;
    ''' only copies of the subject are passed to Boolean operations.
    ''' </summary>
    Friend Shared Function Apply(
                                    ByVal subject As Shell,
                                    ByVal obstacles As IList(Of Shell)) As BridgeConeSolidSubtractionResult

        ' The subject is checked for closure before the null check on obstacles, so a bad subject
        ' fails first; its volume is the reference for the final tolerance.
        Dim initialVolume As Double = ValidatedVolume(subject, "Исходное тело")

        If obstacles Is Nothing Then

            Throw New ArgumentNullException("obstacles")
        End If

        ' Working copy, so orienting and translating never touch the caller's shell.
        Dim remaining As Shell = CloneShell(subject)
        EnsurePositiveOrientation(remaining)

        For Each obstacle As Shell In obstacles

            ' Each obstacle reached by the loop is validated before the overlap test, so a null or
            ' open obstacle throws even if it would have been skipped.
            ValidatedVolume(obstacle, "Вычитаемое тело")

            ' Boxes that only touch or lie apart cannot remove volume, so the obstacle is skipped
            ' without any Boolean work.
            If remaining Is Nothing OrElse Not HasPositiveBoundsOverlap(remaining, obstacle) Then

                Continue For
            End If

            Dim volumeBeforeSubtraction As Double = PositiveVolume(remaining, "Остаток до вычитания")
            Dim remainingBounds As BoundingBox3D = Tools.GetBounds(remaining)
            Dim center As Vector3D = remainingBounds.Center
            ' Both shells get the same offset, so their relative position is kept while the
            ' Boolean operations run near the origin; the difference is moved back by +center
            ' afterwards.
            Dim translatedRemaining As Shell = TranslatedClone(remaining, -center.X, -center.Y, -center.Z)
            Dim translatedObstacle As Shell = TranslatedClone(obstacle, -center.X, -center.Y, -center.Z)
            EnsurePositiveOrientation(translatedRemaining)
            EnsurePositiveOrientation(translatedObstacle)
            ' A fresh copy of the translated remainder goes into each Boolean call, so the
            ' difference below starts from the same geometry even if an operation alters its
            ' input.
            Dim intersection As Shell = Tools.Intersection(CloneShell(translatedRemaining), translatedObstacle)

            ' An empty intersection means the obstacle removes nothing despite overlapping boxes,
            ' so the remainder is kept unchanged.
            If intersection Is Nothing OrElse intersection.Faces.Count() = 0 Then

                Continue For
            End If

            Dim intersectionVolume As Double = ValidatedVolume(intersection, "Пересечение тел")
            Dim difference As Shell = Tools.Difference(CloneShell(translatedRemaining), translatedObstacle)
            ' An empty difference means the obstacle swallowed the whole remainder; afterVolume
            ' then stays 0 for the balance check.
            Dim hasRemaining As Boolean = difference IsNot Nothing AndAlso difference.Faces.Count() > 0
            Dim afterVolume As Double = 0.0

            If hasRemaining Then

                afterVolume = ValidatedVolume(difference, "Остаток после вычитания")
                EnsurePositiveOrientation(difference)
            End If

            ' Rejects Boolean results whose volumes do not add up, before they replace the
            ' remainder.
            ValidateVolumeBalance(
                volumeBeforeSubtraction,
                intersectionVolume,
                afterVolume,
                hasRemaining)

            If hasRemaining Then

                ' Undoes the centring offset, so the remainder is back in the caller's coordinates
                ' for the next obstacle.
                remaining = Tools.Translate(center.X, center.Y, center.Z, difference)
            Else

                ' Nothing is left to subtract from, so later obstacles are neither validated nor
                ' processed.
                remaining = Nothing
                Exit For
            End If
        Next

        Dim remainingVolume As Double = If(remaining Is Nothing, 0.0, PositiveVolume(remaining, "Итоговый остаток"))
        ' Relative tolerance of one part in 100 million. For an initial volume of 100 it is 1e-6,
        ' so 100.0000005 is clamped to 100, while 100.01 throws.
        Dim tolerance As Double = initialVolume * 0.00000001

        If remainingVolume < 0.0 Then

            If remainingVolume >= -tolerance Then

                remainingVolume = 0.0
            Else

                Throw New InvalidOperationException("Объём остатка имеет отрицательное значение.")
            End If
        ElseIf remainingVolume > initialVolume AndAlso remainingVolume <= initialVolume + tolerance Then

            remainingVolume = initialVolume
        ElseIf remainingVolume > initialVolume + tolerance Then

            Throw New InvalidOperationException("Объём остатка превышает исходный объём.")
        End If

        Return New BridgeConeSolidSubtractionResult(
                remaining,
                initialVolume,
                remainingVolume)
    End Function

    ''' <summary>
    ''' Checks one subtraction step: all volumes finite, before positive, parts non-negative, and
    ''' before equal to intersection plus after within before times 1e-8. For before 50,
    ''' intersection 20 and after 30 it passes; after 29.9 leaves 0.1 unaccounted for and throws.
    ''' hasAfter must match afterVolume being positive, or exactly zero when false.
    ''' </summary>
    Friend Shared Sub ValidateVolumeBalance(
                                               ByVal beforeVolume As Double,
                                               ByVal intersectionVolume As Double,
                                               ByVal afterVolume As Double,
                                               ByVal hasAfter As Boolean)

        If Not IsFinite(beforeVolume) OrElse Not IsFinite(intersectionVolume) OrElse Not IsFinite(afterVolume) OrElse beforeVolume <= 0.0 OrElse intersectionVolume < 0.0 OrElse afterVolume < 0.0 Then

            Throw New InvalidOperationException("Вычитание тела получило недопустимые объёмы.")
        End If

        Dim tolerance As Double = beforeVolume * 0.00000001

        If intersectionVolume > beforeVolume + tolerance _
            OrElse afterVolume > beforeVolume + tolerance _
            OrElse Math.Abs(beforeVolume - intersectionVolume - afterVolume) > tolerance _
            OrElse (hasAfter AndAlso afterVolume <= 0.0) _
            OrElse (Not hasAfter AndAlso afterVolume <> 0.0) Then

            Throw New InvalidOperationException("Вычитание тела нарушило баланс объёмов.")
        End If
    End Sub

    ''' <summary>
    ''' Copies into a new Shell through Tools.Copy, so callers get a separate instance; a null
    ''' source throws.
    ''' </summary>
    Private Shared Function CloneShell(ByVal source As Shell) As Shell

        If source Is Nothing Then

            Throw New ArgumentNullException("source")
        End If

        Dim result As New Shell()
        Tools.Copy(source, result)

        Return result
    End Function

    Private Shared Function TranslatedClone(
                                                ByVal source As Shell,
                                                ByVal x As Double,
                                                ByVal y As Double,
                                                ByVal z As Double) As Shell

        ' Translates a copy, so the source shell is not passed to the translation.
        Return Tools.Translate(x, y, z, CloneShell(source))
    End Function

    Private Shared Function ValidatedVolume(
                                                ByVal shell As Shell,
                                                ByVal caption As String) As Double

        If shell Is Nothing Then

            Throw New ArgumentNullException("shell")
        End If

        ' A closed manifold needs every edge to bound exactly two faces; Tools.IsSolid is required
        ' as well.
        If shell.Faces.Count() = 0 OrElse shell.Edges.Count() = 0 _
            OrElse shell.Edges.Cast(Of Edge)().Any(Function(edge As Edge) edge.FacesCount <> 2) _
            OrElse Not Tools.IsSolid(shell) Then

            Throw New InvalidOperationException(caption & " не является замкнутым телом.")
        End If

        Return PositiveVolume(shell, caption)
    End Function

    Private Shared Function PositiveVolume(
                                               ByVal shell As Shell,
                                               ByVal caption As String) As Double

        ' The absolute value is taken, so a shell with inward orientation still reports its size.
        Dim volume As Double = Math.Abs(ShellVolume(shell))

        If Not IsFinite(volume) OrElse volume <= 0.0 Then

            Throw New InvalidOperationException(caption & " имеет неположительный объём.")
        End If

        Return volume
    End Function

    Private Shared Function ShellVolume(ByVal shell As Shell) As Double

        Dim volume As Double
        Dim centerX As Vector3D
        Dim centerY As Vector3D
        Dim centerZ As Vector3D

        ' Mass properties are taken about the bounds center; only the signed volume is used, and
        ' the three vector outputs are discarded.
        Tools.MassProperties(
            shell,
            Tools.GetBounds(shell).Center,
            volume,
            centerX,
            centerY,
            centerZ)

        Return volume
    End Function

    Private Shared Sub EnsurePositiveOrientation(ByVal shell As Shell)

        ' A negative signed volume means the faces point inward; flipping gives a positive signed
        ' volume.
        If ShellVolume(shell) < 0.0 Then

            Tools.Flip(shell)
        End If
    End Sub

    ''' <summary>
    ''' True only if the axis-aligned boxes overlap with positive length on all three axes. X ranges
    ''' 0..2 and 2..5 overlap by 0 and return False; 0..3 and 2..5 overlap by 1.
    ''' </summary>
    Friend Shared Function HasPositiveBoundsOverlap(
                                                        ByVal first As Shell,
                                                        ByVal second As Shell) As Boolean

        Dim firstBounds As BoundingBox3D = Tools.GetBounds(first)
        Dim secondBounds As BoundingBox3D = Tools.GetBounds(second)
        Dim overlapX As Double = Math.Min(firstBounds.Max.X, secondBounds.Max.X) - Math.Max(firstBounds.Min.X, secondBounds.Min.X)
        Dim overlapY As Double = Math.Min(firstBounds.Max.Y, secondBounds.Max.Y) - Math.Max(firstBounds.Min.Y, secondBounds.Min.Y)
        Dim overlapZ As Double = Math.Min(firstBounds.Max.Z, secondBounds.Max.Z) - Math.Max(firstBounds.Min.Z, secondBounds.Min.Z)

        Return overlapX > 0.0 AndAlso overlapY > 0.0 AndAlso overlapZ > 0.0
    End Function

    Private Shared Function IsFinite(ByVal value As Double) As Boolean

        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
