' Identifies structural elements of a bridge pillar with value-equal composite keys and collects
' them into a per-pillar plan of expected elements and involved sub-pillars. Require builds each
' key from the plan's own bridge and pillar, so callers pass only the element-specific parts. A
' plan stays valid until Invalidate first records a failure message.
Option Strict On
Option Explicit On

Imports DalvaTec.StructureElement

''' <summary>
''' Immutable key whose equality covers all seven parts, with the bridge id compared ordinally, so
''' it works as a HashSet or Dictionary key.
''' </summary>
Friend NotInheritable Class SupportRelayoutElementKey
    Implements IEquatable(Of SupportRelayoutElementKey)

    Friend Sub New(
            bridgeId As String,
            classObject As classStructure,
            objectType As typeObject,
            numberPillar As Integer,
            numberSubPillar As Integer,
            member1 As Integer,
            member2 As Integer)
        _BridgeId = bridgeId
        _ClassObject = classObject
        _ObjectType = objectType
        _NumberPillar = numberPillar
        _NumberSubPillar = numberSubPillar
        _Member1 = member1
        _Member2 = member2
    End Sub

    Friend ReadOnly Property BridgeId As String
    Friend ReadOnly Property ClassObject As classStructure
    Friend ReadOnly Property ObjectType As typeObject
    Friend ReadOnly Property NumberPillar As Integer
    Friend ReadOnly Property NumberSubPillar As Integer
    Friend ReadOnly Property Member1 As Integer
    Friend ReadOnly Property Member2 As Integer

    Public Overloads Function Equals(other As SupportRelayoutElementKey) As Boolean Implements IEquatable(Of SupportRelayoutElementKey).Equals
        Return Not other Is Nothing AndAlso
               String.Equals(BridgeId, other.BridgeId, StringComparison.Ordinal) AndAlso
               ClassObject = other.ClassObject AndAlso
               ObjectType = other.ObjectType AndAlso
               NumberPillar = other.NumberPillar AndAlso
               NumberSubPillar = other.NumberSubPillar AndAlso
               Member1 = other.Member1 AndAlso
               Member2 = other.Member2
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Anything that is not a key becomes Nothing, which the typed Equals answers with False.
        Return Equals(TryCast(obj, SupportRelayoutElementKey))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashing the joined text keeps hashes consistent with Equals, because equal parts always
        ' give the same string, for example "B1|2|5|4|1|0|0".
        Return StringComparer.Ordinal.GetHashCode(ToString())
    End Function

    Public Overrides Function ToString() As String
        Return String.Join(
            "|",
            BridgeId,
            CInt(ClassObject),
            CInt(ObjectType),
            NumberPillar,
            NumberSubPillar,
            Member1,
            Member2)
    End Function
End Class

Friend NotInheritable Class SupportRelayoutPlan
    Friend Sub New(bridgeId As String, numberPillar As Integer)
        _BridgeId = bridgeId
        _NumberPillar = numberPillar
    End Sub

    Friend ReadOnly Property BridgeId As String
    Friend ReadOnly Property NumberPillar As Integer
    Friend Property Failure As String

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' A Nothing or empty Failure counts as valid, so Invalidate with an empty message
            ' leaves the plan valid.
            Return String.IsNullOrEmpty(Failure)
        End Get
    End Property

    ''' <summary>
    ''' Set semantics mean that requiring the same element twice stores only one key.
    ''' </summary>
    Friend ReadOnly Expected As New HashSet(Of SupportRelayoutElementKey)
    Friend ReadOnly NumberSubPillars As New HashSet(Of Integer)

    Friend Sub Invalidate(message As String)
        ' Only the first failure is kept, and later messages are ignored while Failure is set.
        If Me.IsValid Then
            Me.Failure = message
        End If
    End Sub

    ''' <summary>
    ''' Records a sub-pillar without expecting any element of it; Require also calls this for every
    ''' key.
    ''' </summary>
    Friend Sub IncludeOwner(numberSubPillar As Integer)
        NumberSubPillars.Add(numberSubPillar)
    End Sub

    ''' <summary>
    ''' Both member numbers default to 0 for elements that are identified without them.
    ''' </summary>
    Friend Sub Require(
            classObject As classStructure,
            objectType As typeObject,
            numberSubPillar As Integer,
            Optional member1 As Integer = 0,
            Optional member2 As Integer = 0)
        IncludeOwner(numberSubPillar)
        Expected.Add(
            New SupportRelayoutElementKey(
                BridgeId,
                classObject,
                objectType,
                NumberPillar,
                numberSubPillar,
                member1,
                member2))
    End Sub
End Class
