' Records of plan-geometry source elements that a projection has emitted into a particular
' orthographic view. One type covers a whole feature, and the other covers a single anchor curve
' with its primitive key, geometry revision and emission flags. Each constructor without a view id
' derives the canonical id through LegacyViewId and chains to the full constructor. The full
' constructor rejects isometric views, validates the id against the view with SheetViewIdentity,
' validates the reference and requires PlanGeometry representation. Fields are set only inside the
' constructors, so instances do not change after creation.
Namespace DrawingCore
  ''' <summary>
  ''' One plan-geometry element emitted into one view, identified by view id, view kind and
  ''' reference.
  ''' </summary>
  Friend NotInheritable Class ProjectionEmittedPlanFeature
    Private _ViewId As String

    Private _View As ProjectionKind

    Private _Reference As SourceElementReference

    Friend Sub New(ByVal view As ProjectionKind, ByVal reference As SourceElementReference)
      ' LegacyViewId runs while the arguments are evaluated, so an isometric view fails before the
      ' chained constructor starts; the chained constructor then checks the view again.
      Me.New(LegacyViewId(view), view, reference)
    End Sub

    Friend Sub New(ByVal viewId As String, ByVal view As ProjectionKind, ByVal reference As SourceElementReference)
      ProjectionAnnotationValidation.OrthographicView(view, NameOf(view))
      ' The stored id is whatever SheetViewIdentity.Validate returns for this view.
      _ViewId = SheetViewIdentity.Validate(viewId, view)
      ProjectionAnnotationValidation.SourceReference(reference, NameOf(reference))
      ' Only PlanGeometry references are accepted, and this check runs after the general reference
      ' checks.
      If reference.Representation <> SourceRepresentation.PlanGeometry Then
        Throw New ArgumentException("Каталог плановой геометрии принимает только плановые ссылки.", NameOf(reference))
      End If

      Me._View = view
      Me._Reference = reference
    End Sub

    Private Shared Function LegacyViewId(view As ProjectionKind) As String
      ProjectionAnnotationValidation.OrthographicView(view, NameOf(view))
      Return SheetViewIdentity.CanonicalId(view)
    End Function

    Friend ReadOnly Property ViewId As String
      Get
        Return _ViewId
      End Get
    End Property

    Friend ReadOnly Property View As ProjectionKind
      Get
        Return _View
      End Get
    End Property

    Friend ReadOnly Property Reference As SourceElementReference
      Get
        Return _Reference
      End Get
    End Property

  End Class

  ''' <summary>
  ''' One anchor curve of a plan feature emitted into a view. The two emission flags are stored
  ''' independently, and both may be False.
  ''' </summary>
  Friend NotInheritable Class ProjectionEmittedPlanCurve
    Private _ViewId As String

    Private _View As ProjectionKind

    Private _Reference As SourceElementReference

    Private _PrimitiveKey As String

    Private _FeatureGeometryRevision As String

    Private _EndpointsEmitted As Boolean

    Private _InteriorEmitted As Boolean

    Private _HasPhysicalElevation As Boolean

    Friend Sub New(ByVal view As ProjectionKind, ByVal reference As SourceElementReference, ByVal primitiveKey As String, ByVal featureGeometryRevision As String,
                   ByVal endpointsEmitted As Boolean, ByVal interiorEmitted As Boolean)
      ' Without an elevation argument, the curve is taken to have a physical elevation.
      Me.New(view, reference, primitiveKey, featureGeometryRevision, endpointsEmitted, interiorEmitted, True)
    End Sub

    Friend Sub New(ByVal view As ProjectionKind, ByVal reference As SourceElementReference, ByVal primitiveKey As String, ByVal featureGeometryRevision As String,
                   ByVal endpointsEmitted As Boolean, ByVal interiorEmitted As Boolean, ByVal hasPhysicalElevation As Boolean)
      Me.New(LegacyViewId(view), view, reference, primitiveKey, featureGeometryRevision, endpointsEmitted, interiorEmitted, hasPhysicalElevation)
    End Sub

    Friend Sub New(ByVal viewId As String, ByVal view As ProjectionKind, ByVal reference As SourceElementReference, ByVal primitiveKey As String, ByVal featureGeometryRevision As String,
                   ByVal endpointsEmitted As Boolean, ByVal interiorEmitted As Boolean, ByVal hasPhysicalElevation As Boolean)
      ' The checks run in the same order as in the feature constructor: view kind first, then the
      ' view id against that view, then the reference.
      ProjectionAnnotationValidation.OrthographicView(view, NameOf(view))
      _ViewId = SheetViewIdentity.Validate(viewId, view)
      ProjectionAnnotationValidation.SourceReference(reference, NameOf(reference))
      If reference.Representation <> SourceRepresentation.PlanGeometry Then
        Throw New ArgumentException("Каталог якорных кривых принимает только плановые ссылки.", NameOf(reference))
      End If
      ' The key and the revision only need to be non-blank. Unlike the reference fields, they have
      ' no length limit and no XML-character check.
      If String.IsNullOrWhiteSpace(primitiveKey) Then
        Throw New ArgumentException("Не задан ключ якорного примитива.", NameOf(primitiveKey))
      End If
      If String.IsNullOrWhiteSpace(featureGeometryRevision) Then
        Throw New ArgumentException("Не задана ревизия геометрии группы.", NameOf(featureGeometryRevision))
      End If

      Me._View = view
      Me._Reference = reference
      Me._PrimitiveKey = primitiveKey
      Me._FeatureGeometryRevision = featureGeometryRevision
      Me._EndpointsEmitted = endpointsEmitted
      Me._InteriorEmitted = interiorEmitted
      Me._HasPhysicalElevation = hasPhysicalElevation
    End Sub

    Private Shared Function LegacyViewId(view As ProjectionKind) As String
      ProjectionAnnotationValidation.OrthographicView(view, NameOf(view))
      Return SheetViewIdentity.CanonicalId(view)
    End Function

    Friend ReadOnly Property ViewId As String
      Get
        Return _ViewId
      End Get
    End Property

    Friend ReadOnly Property View As ProjectionKind
      Get
        Return _View
      End Get
    End Property

    Friend ReadOnly Property Reference As SourceElementReference
      Get
        Return _Reference
      End Get
    End Property

    Friend ReadOnly Property PrimitiveKey As String
      Get
        Return _PrimitiveKey
      End Get
    End Property

    Friend ReadOnly Property FeatureGeometryRevision As String
      Get
        Return _FeatureGeometryRevision
      End Get
    End Property

    Friend ReadOnly Property EndpointsEmitted As Boolean
      Get
        Return _EndpointsEmitted
      End Get
    End Property

    Friend ReadOnly Property InteriorEmitted As Boolean
      Get
        Return _InteriorEmitted
      End Get
    End Property

    Friend ReadOnly Property HasPhysicalElevation As Boolean
      Get
        Return _HasPhysicalElevation
      End Get
    End Property

  End Class

End Namespace
