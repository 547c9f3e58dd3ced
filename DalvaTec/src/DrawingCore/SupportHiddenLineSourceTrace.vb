' Records which model edge a projected segment came from. It stores the owner element reference,
' its revision, the edge's world endpoints and the source-edge parameter at each end. The
' constructor puts the endpoints in a fixed order so the same edge always has the same
' orientation. Slice maps a sub-range of a segment back onto source parameters. HasSameSourceEdge
' tells whether two traces describe one edge.
Namespace DrawingCore

    Friend NotInheritable Class SupportHiddenLineSourceTrace

        ''' <summary>
        ''' The owner must be a Model element; endpoints must differ, and both parameters must be
        ''' finite, within 0 to 1 and different.
        ''' </summary>
        Public Sub New(ownerReference As SourceElementReference, ownerSourceRevision As String, worldA As ModelPoint3, worldB As ModelPoint3, sourceTAtA As Double, sourceTAtB As Double)
            If ownerReference Is Nothing Then
                Throw New ArgumentNullException(NameOf(ownerReference))
            End If
            If ownerReference.Representation <> SourceRepresentation.Model Then
                Throw New ArgumentException("Трасса ребра должна принадлежать элементу модели.", NameOf(ownerReference))
            End If
            If worldA Is Nothing Then
                Throw New ArgumentNullException(NameOf(worldA))
            End If
            If worldB Is Nothing Then
                Throw New ArgumentNullException(NameOf(worldB))
            End If
            ValidateParameter(sourceTAtA, NameOf(sourceTAtA))
            ValidateParameter(sourceTAtB, NameOf(sourceTAtB))
            If sourceTAtA = sourceTAtB Then
                Throw New ArgumentException("Параметры концов трассы должны различаться.", NameOf(sourceTAtB))
            End If
            If SamePoint(worldA, worldB) Then
                Throw New ArgumentException("Исходное ребро должно иметь разные концы.", NameOf(worldB))
            End If

            Me.OwnerReference = ownerReference
            Me.OwnerSourceRevision = ContractValidation.RequiredText(ownerSourceRevision, NameOf(ownerSourceRevision))
            ' The endpoint lower in X, then Y, then Z comes first; on a swap the parameters become
            ' 1 - t, so A=(2,0,0), B=(1,0,0), tA=0.2, tB=0.8 is stored as A=(1,0,0), B=(2,0,0),
            ' tA=0.8, tB=0.2.
            If ComparePoints(worldA, worldB) <= 0 Then
                Me.WorldA = worldA
                Me.WorldB = worldB
                Me.SourceTAtA = sourceTAtA
                Me.SourceTAtB = sourceTAtB
            Else
                Me.WorldA = worldB
                Me.WorldB = worldA
                Me.SourceTAtA = 1.0 - sourceTAtA
                Me.SourceTAtB = 1.0 - sourceTAtB
            End If
            ' Checked again because 1 - t can merge distinct values in double arithmetic, for
            ' example 1e-20 and 2e-20 both become 1.0.
            If Me.SourceTAtA = Me.SourceTAtB Then
                Throw New ArgumentException("Параметры концов трассы должны различаться после канонизации.", NameOf(sourceTAtB))
            End If
        End Sub

        Friend ReadOnly Property OwnerReference As SourceElementReference
        Friend ReadOnly Property OwnerSourceRevision As String
        Friend ReadOnly Property WorldA As ModelPoint3
        Friend ReadOnly Property WorldB As ModelPoint3
        Friend ReadOnly Property SourceTAtA As Double
        Friend ReadOnly Property SourceTAtB As Double

        ''' <summary>
        ''' The arguments are fractions along this trace, interpolated between SourceTAtA and
        ''' SourceTAtB: with 0.2 and 0.6, a slice from 0.25 to 0.5 gives 0.3 to 0.4. Nothing is
        ''' returned when both ends interpolate to the same value.
        ''' </summary>
        Friend Function Slice(startParameter As Double, endParameter As Double) As SupportHiddenLineSourceTrace
            ValidateParameter(startParameter, NameOf(startParameter))
            ValidateParameter(endParameter, NameOf(endParameter))
            If endParameter <= startParameter Then
                Throw New ArgumentOutOfRangeException(NameOf(endParameter))
            End If
            Dim start = Interpolate(SourceTAtA, SourceTAtB, startParameter)
            Dim [end] = Interpolate(SourceTAtA, SourceTAtB, endParameter)
            If start = [end] Then
                Return Nothing
            End If
            ' The stored endpoints are already in order, so the constructor does not swap them and
            ' the new parameters are kept as given.
            Return WithEndpointParameters(start, [end])
        End Function

        Friend Function WithEndpointParameters(sourceTAtA As Double, sourceTAtB As Double) As SupportHiddenLineSourceTrace
            Return New SupportHiddenLineSourceTrace(OwnerReference, OwnerSourceRevision, WorldA, WorldB, sourceTAtA, sourceTAtB)
        End Function

        ''' <summary>
        ''' Comparison is exact with no tolerance. Endpoints are compared in their stored order, so
        ''' traces of one edge given in opposite directions still match.
        ''' </summary>
        Friend Function HasSameSourceEdge(other As SupportHiddenLineSourceTrace) As Boolean
            Return other IsNot Nothing AndAlso
                ReferencesEqual(OwnerReference, other.OwnerReference) AndAlso
                String.Equals(OwnerSourceRevision, other.OwnerSourceRevision, StringComparison.Ordinal) AndAlso
                SamePoint(WorldA, other.WorldA) AndAlso
                SamePoint(WorldB, other.WorldB)
        End Function

        Private Shared Sub ValidateParameter(value As Double, parameterName As String)
            ' NaN needs its own test because every comparison with it is false.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0.0 OrElse value > 1.0 Then
                Throw New ArgumentOutOfRangeException(parameterName)
            End If
        End Sub

        Private Shared Function Interpolate(a As Double, b As Double, parameter As Double) As Double
            Return a + (b - a) * parameter
        End Function

        Private Shared Function SamePoint(first As ModelPoint3, second As ModelPoint3) As Boolean
            Return first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
        End Function

        ''' <summary>
        ''' Orders points by X, then Y, then Z, and fixes the stored orientation.
        ''' </summary>
        Private Shared Function ComparePoints(first As ModelPoint3, second As ModelPoint3) As Integer
            Dim result = first.X.CompareTo(second.X)
            If result <> 0 Then
                Return result
            End If
            result = first.Y.CompareTo(second.Y)
            If result <> 0 Then
                Return result
            End If
            Return first.Z.CompareTo(second.Z)
        End Function

        ''' <summary>
        ''' Compares the reference field by field with ordinal string comparison; Nothing on either
        ''' side gives False.
        ''' </summary>
        Private Shared Function ReferencesEqual(first As SourceElementReference, second As SourceElementReference) As Boolean
            Return first IsNot Nothing AndAlso second IsNot Nothing AndAlso
                String.Equals(first.Scope.BridgeId, second.Scope.BridgeId, StringComparison.Ordinal) AndAlso
                String.Equals(first.Scope.SupportAxisRawId, second.Scope.SupportAxisRawId, StringComparison.Ordinal) AndAlso
                String.Equals(first.RawElementId, second.RawElementId, StringComparison.Ordinal) AndAlso
                String.Equals(first.SemanticKey, second.SemanticKey, StringComparison.Ordinal) AndAlso
                String.Equals(first.LogicalKind, second.LogicalKind, StringComparison.Ordinal) AndAlso
                first.Representation = second.Representation
        End Function

    End Class

End Namespace
