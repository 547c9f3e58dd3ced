' Turns a chosen projection pick candidate into an immutable pair of glyph kind and short caption,
' used only to show snap feedback. Describe branches on the candidate's snap kind. For
' intersections it also checks the anchor witness to tell a physical crossing from an apparent
' one. DescribePlanCurve maps plan-curve snap kinds onto the same glyph and caption pairs.
Option Strict On

Imports DalvaTec.DrawingCore

''' <summary>Краткое описание визуальной обратной связи поверх объектного захвата CAD.</summary>
Friend NotInheritable Class ProjectionSnapFeedbackDescriptor
    ''' <summary>
    ''' Stores both values as given, with no validation, so the caption may be Nothing.
    ''' </summary>
    Friend Sub New(glyphKind As ProjectionSnapGlyphKind, shortCaption As String)
        _GlyphKind = glyphKind
        _ShortCaption = shortCaption
    End Sub

    Friend ReadOnly Property GlyphKind As ProjectionSnapGlyphKind
    Friend ReadOnly Property ShortCaption As String
End Class

''' <summary>
''' Преобразует выбранного кандидата проекционного черчения в единое описание обратной связи.
''' Описание не участвует в создании объекта и обладает только визуальной ответственностью.
''' </summary>
Friend NotInheritable Class ProjectionSnapFeedback
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fails fast on three kinds of input: a Nothing candidate, an intersection candidate without
    ''' an intersection witness, and an unlisted snap kind.
    ''' </summary>
    Friend Shared Function Describe(candidate As ProjectionPickCandidate) As ProjectionSnapFeedbackDescriptor
        If candidate Is Nothing Then Throw New ArgumentNullException(NameOf(candidate))

        Select Case candidate.SnapKind
            Case ProjectionSnapKind.Node
                Return New ProjectionSnapFeedbackDescriptor(
                    ProjectionSnapGlyphKind.CirclePlus,
                    "Узел")
            Case ProjectionSnapKind.Endpoint
                Return New ProjectionSnapFeedbackDescriptor(
                    ProjectionSnapGlyphKind.Square,
                    "Конец")
            Case ProjectionSnapKind.Midpoint
                Return New ProjectionSnapFeedbackDescriptor(
                    ProjectionSnapGlyphKind.Triangle,
                    "Середина")
            Case ProjectionSnapKind.Center
                Return New ProjectionSnapFeedbackDescriptor(
                    ProjectionSnapGlyphKind.Circle,
                    "Центр")
            Case ProjectionSnapKind.Nearest
                Return New ProjectionSnapFeedbackDescriptor(
                    ProjectionSnapGlyphKind.Hourglass,
                    "Ближайшая")
            Case ProjectionSnapKind.Intersection
                ' An intersection snap must carry a ProjectedIntersection witness, because the
                ' checks below read both of its references.
                Dim witness = candidate.AnchorWitness
                If witness Is Nothing OrElse witness.Kind <> ProjectionAnchorKind.ProjectedIntersection Then
                    Throw New ArgumentException(
                        "Кандидат пересечения не содержит якорь пересечения.",
                        NameOf(candidate))
                End If

                ' An intersection counts as physical in two cases. The first is when it yields a
                ' world point. The second is when either reference comes from plan geometry and
                ' the owner map accepts the witness as a physical level anchor. The world point
                ' itself is not used afterwards.
                Dim isPhysical = False
                Dim worldPoint As ModelPoint3 = Nothing
                If witness.ProjectedIntersection.TryGetPhysicalWorldPoint(worldPoint) Then
                    isPhysical = True
                ElseIf (witness.ProjectedIntersection.FirstReference.Representation = SourceRepresentation.PlanGeometry OrElse
                        witness.ProjectedIntersection.SecondReference.Representation = SourceRepresentation.PlanGeometry) AndAlso
                       candidate.OwnerMap.ValidatePhysicalLevelAnchor(
                           candidate.ViewId,
                           candidate.View,
                           candidate.Reference,
                           witness) Then
                    isPhysical = True
                End If
                ' A physical intersection gets the boxed cross and "Пересечение". Any other gets
                ' the plain cross and "Кажущееся пересечение".
                Return New ProjectionSnapFeedbackDescriptor(
                    If(isPhysical, ProjectionSnapGlyphKind.BoxedCross, ProjectionSnapGlyphKind.Cross),
                    If(isPhysical, "Пересечение", "Кажущееся пересечение"))
            ' Unlike DescribePlanCurve, unknown snap kinds raise an exception here instead of
            ' falling back to a default glyph.
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(candidate))
        End Select
    End Function

    ''' <summary>
    ''' Start and End share the endpoint square, and Midpoint and SegmentMidpoint share the
    ''' triangle. Every other plan-curve kind falls back to the hourglass "Ближайшая" rather than
    ''' throwing.
    ''' </summary>
    Private Shared Function DescribePlanCurve(snapKind As ProjectionPlanCurveSnapKind) As ProjectionSnapFeedbackDescriptor
        Select Case snapKind
            Case ProjectionPlanCurveSnapKind.Start, ProjectionPlanCurveSnapKind.End
                Return New ProjectionSnapFeedbackDescriptor(ProjectionSnapGlyphKind.Square, "Конец")
            Case ProjectionPlanCurveSnapKind.Vertex
                Return New ProjectionSnapFeedbackDescriptor(ProjectionSnapGlyphKind.CirclePlus, "Узел")
            Case ProjectionPlanCurveSnapKind.Midpoint, ProjectionPlanCurveSnapKind.SegmentMidpoint
                Return New ProjectionSnapFeedbackDescriptor(ProjectionSnapGlyphKind.Triangle, "Середина")
            Case Else
                Return New ProjectionSnapFeedbackDescriptor(ProjectionSnapGlyphKind.Hourglass, "Ближайшая")
        End Select
    End Function

End Class
