' Immutable contracts describe where a drawing element comes from and the 3D pieces it is built
' from. Every constructor checks its arguments before storing them: text goes through
' ContractValidation.RequiredText, enums through ContractValidation.ValidateEnum, and null
' references throw ArgumentNullException. Fields are assigned only in constructors and exposed
' through read-only properties. SupportScope pairs a bridge id with a support axis id and is
' embedded in SourceElementReference. ModelTriangle and ModelTopologyEdge hold non-null
' ModelPoint3 corners, and edges also carry a restricted flag set.
Namespace DrawingCore

    ''' <summary>
    ''' Identifies one support axis of one bridge; both ids are kept exactly as RequiredText returns
    ''' them.
    ''' </summary>
    Public NotInheritable Class SupportScope
        Private _BridgeId As String

        Private _SupportAxisRawId As String

        Public Sub New(bridgeId As String,
                       supportAxisRawId As String)
            _BridgeId = ContractValidation.RequiredText(bridgeId, NameOf(bridgeId))
            _SupportAxisRawId = ContractValidation.RequiredText(supportAxisRawId, NameOf(supportAxisRawId))
        End Sub

        Public ReadOnly Property BridgeId As String
            Get
                Return _BridgeId
            End Get
        End Property

        Public ReadOnly Property SupportAxisRawId As String
            Get
                Return _SupportAxisRawId
            End Get
        End Property

        ''' <summary>
        ''' Compares both ids ordinally, so case and culture matter. A null argument yields False
        ''' instead of throwing. The class does not override Equals, so dictionaries and sets still
        ''' compare instances by reference and only this method compares by value.
        ''' </summary>
        Friend Function Matches(other As SupportScope) As Boolean
            Return other IsNot Nothing AndAlso
                   String.Equals(BridgeId, other.BridgeId, StringComparison.Ordinal) AndAlso
                   String.Equals(SupportAxisRawId, other.SupportAxisRawId, StringComparison.Ordinal)
        End Function
    End Class

    ''' <summary>
    ''' Ties a raw element id to its support scope, a semantic key, a logical kind and the
    ''' representation the element came from.
    ''' </summary>
    Public NotInheritable Class SourceElementReference
        Private _Scope As SupportScope

        Private _RawElementId As String

        Private _SemanticKey As String

        Private _LogicalKind As String

        Private _Representation As SourceRepresentation

        Public Sub New(scope As SupportScope,
                       rawElementId As String,
                       semanticKey As String,
                       logicalKind As String,
                       representation As SourceRepresentation)
            ' Scope is checked first, then the enum, then the three texts, so when several
            ' arguments are bad the exception names the first one in that order.
            If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))
            ContractValidation.ValidateEnum(representation, NameOf(representation))
            _Scope = scope
            _RawElementId = ContractValidation.RequiredText(rawElementId, NameOf(rawElementId))
            _SemanticKey = ContractValidation.RequiredText(semanticKey, NameOf(semanticKey))
            _LogicalKind = ContractValidation.RequiredText(logicalKind, NameOf(logicalKind))
            _Representation = representation
        End Sub

        Public ReadOnly Property Scope As SupportScope
            Get
                Return _Scope
            End Get
        End Property

        Public ReadOnly Property RawElementId As String
            Get
                Return _RawElementId
            End Get
        End Property

        Public ReadOnly Property SemanticKey As String
            Get
                Return _SemanticKey
            End Get
        End Property

        Public ReadOnly Property LogicalKind As String
            Get
                Return _LogicalKind
            End Get
        End Property

        Public ReadOnly Property Representation As SourceRepresentation
            Get
                Return _Representation
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Three non-null corner points; nothing here checks that they are distinct or non-collinear.
    ''' </summary>
    Public NotInheritable Class ModelTriangle
        Private _A As ModelPoint3

        Private _B As ModelPoint3

        Private _C As ModelPoint3

        Public Sub New(a As ModelPoint3,
                       b As ModelPoint3,
                       c As ModelPoint3)
            If a Is Nothing Then Throw New ArgumentNullException(NameOf(a))
            If b Is Nothing Then Throw New ArgumentNullException(NameOf(b))
            If c Is Nothing Then Throw New ArgumentNullException(NameOf(c))
            _A = a
            _B = b
            _C = c
        End Sub

        Public ReadOnly Property A As ModelPoint3
            Get
                Return _A
            End Get
        End Property

        Public ReadOnly Property B As ModelPoint3
            Get
                Return _B
            End Get
        End Property

        Public ReadOnly Property C As ModelPoint3
            Get
                Return _C
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Edge between two non-null points, carrying only flags from the supported mask.
    ''' </summary>
    Public NotInheritable Class ModelTopologyEdge
        ''' <summary>
        ''' Mask of the only flag bits an edge may carry; any other bit is rejected in the
        ''' constructor.
        ''' </summary>
        Private Const SupportedFlags As ModelTopologyEdgeFlags =
            ModelTopologyEdgeFlags.SmoothSeam Or ModelTopologyEdgeFlags.AuthorHidden

        Private _A As ModelPoint3

        Private _B As ModelPoint3

        Private _Flags As ModelTopologyEdgeFlags

        Public Sub New(a As ModelPoint3,
                       b As ModelPoint3,
                       flags As ModelTopologyEdgeFlags)
            If a Is Nothing Then Throw New ArgumentNullException(NameOf(a))
            If b Is Nothing Then Throw New ArgumentNullException(NameOf(b))
            ' Any bit outside the mask survives the And Not and triggers the exception. SmoothSeam
            ' Or AuthorHidden passes. No flags (zero) also passes, because zero And anything is
            ' zero.
            If (flags And Not SupportedFlags) <> 0 Then Throw New ArgumentOutOfRangeException(NameOf(flags))
            _A = a
            _B = b
            _Flags = flags
        End Sub

        Public ReadOnly Property A As ModelPoint3
            Get
                Return _A
            End Get
        End Property

        Public ReadOnly Property B As ModelPoint3
            Get
                Return _B
            End Get
        End Property

        Public ReadOnly Property Flags As ModelTopologyEdgeFlags
            Get
                Return _Flags
            End Get
        End Property
    End Class

End Namespace
