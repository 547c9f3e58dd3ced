' Immutable holders used while picking projection annotations: the outcome of accepting a pick, a
' leader anchor pairing a candidate with a paper point, and an alignment guide that points at a
' target dimension. Each sets all its values in a constructor and exposes them as read-only
' properties.
Imports DalvaTec.DrawingCore

Friend NotInheritable Class ProjectionAnnotationPickAcceptance
   ''' <summary>
   ''' ViewId is derived from the view: Front, Top and Left give "front", "top" and "left", and any
   ''' other kind gives Nothing. The candidates and annotation id are stored without checks.
   ''' </summary>
   Friend Sub New(
       ByVal completedValue As Boolean,
       ByVal firstValue As ProjectionPickCandidate,
       ByVal secondValue As ProjectionPickCandidate,
       ByVal viewValue As ProjectionKind,
       ByVal axisValue As SemanticAxis,
       ByVal newAnnotationIdValue As String)
       Completed = completedValue
       FirstCandidate = firstValue
       SecondCandidate = secondValue
       Select Case viewValue
           Case ProjectionKind.Front
               ViewId = "front"
           Case ProjectionKind.Top
               ViewId = "top"
           Case ProjectionKind.Left
               ViewId = "left"
           Case Else
               ViewId = Nothing
       End Select
       View = viewValue
       Axis = axisValue
       NewAnnotationId = newAnnotationIdValue
   End Sub

   ''' <summary>
   ''' The explicit view id goes through ProjectionViewIdentity.Validate against the view kind
   ''' before being stored; no mapping from the kind is applied here.
   ''' </summary>
   Friend Sub New(
       ByVal completedValue As Boolean,
       ByVal firstValue As ProjectionPickCandidate,
       ByVal secondValue As ProjectionPickCandidate,
       ByVal viewIdValue As String,
       ByVal viewValue As ProjectionKind,
       ByVal axisValue As SemanticAxis,
       ByVal newAnnotationIdValue As String)
       Completed = completedValue
       FirstCandidate = firstValue
       SecondCandidate = secondValue
       ViewId = DrawingCore.ProjectionViewIdentity.Validate(viewIdValue, viewValue, NameOf(viewIdValue))
       View = viewValue
       Axis = axisValue
       NewAnnotationId = newAnnotationIdValue
   End Sub

   Friend ReadOnly Property Completed As Boolean
   Friend ReadOnly Property FirstCandidate As ProjectionPickCandidate
   Friend ReadOnly Property SecondCandidate As ProjectionPickCandidate
   Friend ReadOnly Property ViewId As String
   Friend ReadOnly Property View As ProjectionKind
   Friend ReadOnly Property Axis As SemanticAxis
   Friend ReadOnly Property NewAnnotationId As String

End Class

Friend NotInheritable Class ProjectionLeaderPickAnchor

   Friend Sub New(ByVal candidate As ProjectionPickCandidate,
       ByVal paperPoint As PaperPoint2)
       ' Both values are required, so a created anchor always has a candidate and a point.
       If candidate Is Nothing Then Throw New ArgumentNullException(NameOf(candidate))
       If paperPoint Is Nothing Then Throw New ArgumentNullException(NameOf(paperPoint))

       Me._Candidate = candidate
       Me._PaperPoint = paperPoint

   End Sub

   Friend ReadOnly Property Candidate As ProjectionPickCandidate
   Friend ReadOnly Property PaperPoint As PaperPoint2

End Class

Friend NotInheritable Class ProjectionAnnotationAlignmentGuide

   ''' <summary>
   ''' The dimension key is built from the id by prefixing "user:". For example, id "d7" gives key
   ''' "user:d7". An empty or Nothing id throws.
   ''' </summary>
   Friend Sub New(ByVal targetAnnotationId As String,
       ByVal startPoint As PaperPoint2, ByVal endPoint As PaperPoint2)
       If String.IsNullOrEmpty(targetAnnotationId) Then Throw New ArgumentException("Не указан целевой размер.", NameOf(targetAnnotationId))
       If startPoint Is Nothing Then Throw New ArgumentNullException(NameOf(startPoint))
       If endPoint Is Nothing Then Throw New ArgumentNullException(NameOf(endPoint))

       Me._TargetAnnotationId = targetAnnotationId
       Me._TargetDimensionKey = "user:" & targetAnnotationId
       Me._StartPoint = startPoint
       Me._EndPoint = endPoint

   End Sub

   ''' <summary>
   ''' Stores the key and id exactly as given; it is reached only through FromDimensionKey, which
   ''' has already validated them.
   ''' </summary>
   Private Sub New(ByVal targetDimensionKey As String,
       ByVal targetAnnotationId As String,
       ByVal startPoint As PaperPoint2, ByVal endPoint As PaperPoint2)
       Me._TargetDimensionKey = targetDimensionKey
       Me._TargetAnnotationId = targetAnnotationId
       Me._StartPoint = startPoint
       Me._EndPoint = endPoint
   End Sub

''' <summary>
''' Validates the key with ProjectionAnnotationValidation.DimensionKey and obtains the annotation id
''' from ManualDimensionId. The key is kept as passed, not rebuilt with the "user:" prefix.
''' </summary>
Friend Shared Function FromDimensionKey(ByVal key As String,
	ByVal startPoint As PaperPoint2,
	ByVal endPoint As PaperPoint2) As ProjectionAnnotationAlignmentGuide
	DrawingCore.ProjectionAnnotationValidation.DimensionKey(key, NameOf(key))
	If startPoint Is Nothing Then Throw New ArgumentNullException(NameOf(startPoint))
	If endPoint Is Nothing Then Throw New ArgumentNullException(NameOf(endPoint))
	Dim annotationId As String =
		DrawingCore.ProjectionAnnotationValidation.ManualDimensionId(
			key, NameOf(key))
	Return New ProjectionAnnotationAlignmentGuide(
		key, annotationId, startPoint, endPoint)

End Function

   Friend ReadOnly Property TargetAnnotationId As String
   Friend ReadOnly Property TargetDimensionKey As String
   Friend ReadOnly Property StartPoint As PaperPoint2
   Friend ReadOnly Property EndPoint As PaperPoint2

End Class
