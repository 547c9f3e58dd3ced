' Carries the outcome of resolving a source reference: its kind, the matched element snapshot and
' an optional message. The constructor ties the element to the kind, so Element is present exactly
' when the kind is Exact or ReplacementCandidate.
Imports System


Namespace DrawingCore
Public NotInheritable Class ReferenceResolution

    Private _Kind As ReferenceResolutionKind
    Private _Element As SourceElementSnapshot
    Private _Message As String

    Public Sub New(ByVal kind As ReferenceResolutionKind, ByVal element As SourceElementSnapshot, Optional ByVal message As String = Nothing)
        ContractValidation.ValidateEnum(kind, NameOf(kind))
        If kind = ReferenceResolutionKind.Exact OrElse kind = ReferenceResolutionKind.ReplacementCandidate Then
            If element Is Nothing Then Throw New System.ArgumentNullException(NameOf(element))
        ElseIf element IsNot Nothing Then
            Throw New System.ArgumentException("Для неразрешенной ссылки снимок элемента не задается.", NameOf(element))
        End If
        _Kind = kind
        _Element = element
        ' A missing message is stored as an empty string, so Message is never Nothing.
        _Message = If(message, String.Empty)
    End Sub

    Public ReadOnly Property Kind As ReferenceResolutionKind
        Get
            Return _Kind
        End Get
    End Property

    Public ReadOnly Property Element As SourceElementSnapshot
        Get
            Return _Element
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

End Class
End Namespace
