' Names one extreme point of a bound source element: the binding it belongs to, the axis to
' measure along, and whether the minimum or maximum coordinate is wanted. The engine finds that
' coordinate over all vertices of the element, and a dimension needs two such features on the same
' axis.
Option Strict On
Option Explicit On
Option Infer Off
Imports System

Namespace DrawingCore
Public NotInheritable Class SemanticFeatureReference

    Private _BindingId As String
    Private _Axis As SemanticAxis
    Private _Extremum As SemanticExtremum

    Public Sub New(ByVal bindingId As String, ByVal axis As SemanticAxis, ByVal extremum As SemanticExtremum)
        ContractValidation.ValidateEnum(axis, NameOf(axis))
        ContractValidation.ValidateEnum(extremum, NameOf(extremum))
        _BindingId = ContractValidation.RequiredText(bindingId, NameOf(bindingId))
        _Axis = axis
        _Extremum = extremum
    End Sub

    Public ReadOnly Property BindingId As String
        Get
            Return _BindingId
        End Get
    End Property

    Public ReadOnly Property Axis As SemanticAxis
        Get
            Return _Axis
        End Get
    End Property

    Public ReadOnly Property Extremum As SemanticExtremum
        Get
            Return _Extremum
        End Get
    End Property

End Class
End Namespace
