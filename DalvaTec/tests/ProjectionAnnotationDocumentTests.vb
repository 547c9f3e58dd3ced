Imports DalvaTec.DrawingCore

Public Class ProjectionAnnotationDocumentTests

    ''' <summary>
    ''' Builds a document with only free texts, one per id at the same paper point; the flag goes in
    ''' as the last constructor argument.
    ''' </summary>
    Private Shared Function WithTexts(show As Boolean, ParamArray ids() As String) As ProjectionAnnotationDocument
        Return New ProjectionAnnotationDocument(
            Enumerable.Empty(Of SourceElementBinding)(),
            Enumerable.Empty(Of ProjectionLinearDimensionIntent)(),
            Enumerable.Empty(Of ProjectionLeaderIntent)(),
            Enumerable.Empty(Of ProjectionLevelMarkIntent)(),
            ids.Select(Function(id) New ProjectionFreeTextIntent(id, "text " & id, New PaperPoint2(10, 20))),
            Enumerable.Empty(Of ProjectionAutomaticDimensionOffset)(),
            Enumerable.Empty(Of ProjectionDimensionAlignmentGroup)(),
            show)
    End Function

    <Fact>
    Public Sub AnnotationsKeepOrdinalIdOrderAndRefuseRepeatedIds()
        Dim document = WithTexts(True, "b", "a", "B")

        ' Input order b, a, B is replaced by ordinal order, where uppercase "B" sorts before both
        ' lowercase ids.
        Assert.Equal(New String() {"B", "a", "b"}, document.FreeTexts.Select(Function(item) item.AnnotationId).ToArray())
        ' A repeated id throws instead of keeping one of the two texts.
        Assert.Throws(Of ArgumentException)(Function() WithTexts(True, "a", "b", "a"))
    End Sub

    <Fact>
    Public Sub OnlyADocumentSayingNothingBeyondEmptyIsDefault()
        ' IsDefault needs both no annotations and the flag True; either a False flag or a single
        ' text makes the document non-default.
        Assert.True(WithTexts(True).IsDefault)
        Assert.False(WithTexts(False).IsDefault)
        Assert.False(WithTexts(True, "a").IsDefault)
    End Sub

End Class
