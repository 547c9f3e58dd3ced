' Describes one drawing dimension as a pair of semantic features on bound source elements, a
' manual offset on paper, and the length last computed between the features in metres. Instances
' never change. The engine builds a new one with a fresh length on refresh, and the session builds
' one with a new offset when that offset is edited.
Option Strict On
Option Explicit On
Option Infer Off
Imports System

Namespace DrawingCore
Public NotInheritable Class DrawingDimensionIntent

    Private _DimensionId As String
    Private _FirstFeature As SemanticFeatureReference
    Private _SecondFeature As SemanticFeatureReference
    Private _PaperManualOffset As PaperPoint2
    Private _LastComputedMetres As Double

    Public Sub New(ByVal dimensionId As String,
                   ByVal firstFeature As SemanticFeatureReference,
                   ByVal secondFeature As SemanticFeatureReference,
                   ByVal paperManualOffset As PaperPoint2,
                   ByVal lastComputedMetres As Double)
        If firstFeature Is Nothing Then Throw New ArgumentNullException(NameOf(firstFeature))
        If secondFeature Is Nothing Then Throw New ArgumentNullException(NameOf(secondFeature))
        If paperManualOffset Is Nothing Then Throw New ArgumentNullException(NameOf(paperManualOffset))
        ' The length must be finite before the sign check. Zero is allowed, so two features at the
        ' same coordinate still give a valid dimension.
        ContractValidation.Finite(lastComputedMetres, NameOf(lastComputedMetres))
        If lastComputedMetres < 0.0R Then Throw New ArgumentOutOfRangeException(NameOf(lastComputedMetres))
        ' The value returned by RequiredText is stored. Documents compare these ids ordinally to
        ' enforce uniqueness.
        _DimensionId = ContractValidation.RequiredText(dimensionId, NameOf(dimensionId))
        _FirstFeature = firstFeature
        _SecondFeature = secondFeature
        _PaperManualOffset = paperManualOffset
        _LastComputedMetres = lastComputedMetres
    End Sub

    Public ReadOnly Property DimensionId As String
        Get
            Return _DimensionId
        End Get
    End Property

    Public ReadOnly Property FirstFeature As SemanticFeatureReference
        Get
            Return _FirstFeature
        End Get
    End Property

    Public ReadOnly Property SecondFeature As SemanticFeatureReference
        Get
            Return _SecondFeature
        End Get
    End Property

    Public ReadOnly Property PaperManualOffset As PaperPoint2
        Get
            Return _PaperManualOffset
        End Get
    End Property

    Public ReadOnly Property LastComputedMetres As Double
        Get
            Return _LastComputedMetres
        End Get
    End Property

End Class
End Namespace
