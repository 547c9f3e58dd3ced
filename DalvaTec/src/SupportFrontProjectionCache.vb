''' <summary>
''' Turns a set of per-owner support snapshots into one front-view hidden-line projection and caches
''' the last successful result. Project drops null items and sorts the rest by Owner. It checks that
''' every snapshot is ready, that owners are distinct, and that all snapshots share one scope and
''' frame. It then merges their elements into one combined capture for the projector. Visible edges
''' come back in frame-local coordinates. Each becomes a world-space segment plus a 2D scene line,
''' with metadata looked up by binding id. The joined snapshot revisions form the cache key, and
''' every failure path clears the cache.
''' </summary>
Friend NotInheritable Class SupportFrontProjectionCache
    ''' <summary>
    ''' Hidden-line projection applied to the combined capture; the parameterless constructor
    ''' supplies ProjectDefault, and the other constructor lets a caller inject any function.
    ''' </summary>
    Private ReadOnly projector As Func(Of DrawingCore.SourceCapture, DrawingCore.SupportHiddenLineProjectionResult)
    ''' <summary>
    ''' Key of the cached result: the snapshot revisions joined in owner order. It is set together
    ''' with cachedResult and cleared together with it.
    ''' </summary>
    Private cachedRevision As String
    Private cachedResult As SupportFrontProjectionResult

    Friend Sub New()
        Me.New(AddressOf ProjectDefault)
    End Sub

    Friend Sub New(projector As Func(Of DrawingCore.SourceCapture, DrawingCore.SupportHiddenLineProjectionResult))
        If projector Is Nothing Then
            Throw New ArgumentNullException(NameOf(projector))
        End If
        Me.projector = projector
    End Sub

    Friend Function Project(sources As IEnumerable(Of SupportFrontSourceSnapshot)) As SupportFrontProjectionResult
        ' Null sources count as empty and null snapshots are skipped. Sorting by Owner makes the
        ' revision key and element order independent of input order, so owners 2,1 and 1,2 give
        ' the same key.
        Dim snapshots = (If(sources, Enumerable.Empty(Of SupportFrontSourceSnapshot)())).Where(Function(item) item IsNot Nothing).OrderBy(Function(item) item.Owner).ToArray()
        ' No snapshots yields a ready empty result with revision "empty"; the cache is neither
        ' used nor cleared here.
        If snapshots.Length = 0 Then
            Return EmptyReady("empty")
        End If

        ' One unready snapshot fails the whole projection with the message of the first failed
        ' owner in sorted order. The revision still lists every snapshot's revision.
        Dim failed = snapshots.FirstOrDefault(Function(item) Not item.IsReady)
        If failed IsNot Nothing Then
            Clear()
            Return Failure(String.Join("|", snapshots.Select(Function(item) item.Revision)), failed.FailureMessage)
        End If
        ' Checked after readiness, so a duplicate owner is only reported when all snapshots are
        ' ready.
        If snapshots.Select(Function(item) item.Owner).Distinct().Count() <> snapshots.Length Then
            Clear()
            Return Failure("duplicate-owner", "Снимки фронтальной проекции содержат повторяющуюся подопору.")
        End If

        ' Any change to any snapshot's capture revision or metadata changes this key. An equal key
        ' returns the same cached instance without calling the projector.
        Dim revision = String.Join("|", snapshots.Select(Function(item) item.Revision))
        If cachedResult IsNot Nothing AndAlso String.Equals(cachedRevision, revision, StringComparison.Ordinal) Then
            Return cachedResult
        End If

        ' Exceptions from here on, including frame mismatch, metadata clash, missing metadata and
        ' projector errors, become a failure result carrying the exception message.
        Try
            Dim first = snapshots(0).Capture
            ' The combined capture is projected in the first snapshot's frame, so every other
            ' snapshot must match its scope and frame.
            For Each snapshot In snapshots.Skip(1)
                If Not first.Scope.Matches(snapshot.Capture.Scope) OrElse Not SameFrame(first.Frame, snapshot.Capture.Frame) Then
                    Throw New InvalidOperationException("Снимки фронтальной проекции используют разные опоры или системы координат.")
                End If
            Next

            ' Binding ids must be unique across all owners, because visible edges are matched back
            ' to metadata by binding id alone.
            Dim metadata = New Dictionary(Of String, SupportFrontElementMetadata)(StringComparer.Ordinal)
            For Each snapshot In snapshots
                For Each item In snapshot.Metadata
                    If metadata.ContainsKey(item.Key) Then
                        Throw New InvalidOperationException("Идентификатор модели фронтальной проекции должен быть уникальным.")
                    End If
                    metadata.Add(item.Key, item.Value)
                Next
            Next

            ' Elements are concatenated in owner order under the first snapshot's scope and frame.
            Dim combinedCapture = New DrawingCore.SourceCapture(first.Scope, "support-front-combined", first.Frame, snapshots.SelectMany(Function(item) item.Capture.Elements))
            Dim projection = Me.projector(combinedCapture)
            If projection Is Nothing Then
                Throw New InvalidOperationException("Расчёт фронтальной проекции не вернул результат.")
            End If
            Dim segments = New List(Of SupportFrontWorldSegment)()
            Dim structuralScene = New SupportPreviewScene()
            ' Hidden edges are discarded. Every visible edge must have metadata, otherwise the
            ' whole projection fails.
            For Each visible In projection.Segments.Where(Function(item) Not item.IsHidden)
                Dim elementMetadata As SupportFrontElementMetadata = Nothing
                If Not metadata.TryGetValue(visible.BindingId, elementMetadata) Then
                    Throw New InvalidOperationException($"Для видимого ребра отсутствуют метаданные модели: {visible.BindingId}")
                End If
                ' Projector points are frame-local. Segments are converted to world space, while
                ' the scene line takes local X and Z directly, dropping local Y.
                Dim worldA = ToWorld(first.Frame, visible.A)
                Dim worldB = ToWorld(first.Frame, visible.B)
                segments.Add(New SupportFrontWorldSegment(worldA, worldB, elementMetadata.Owner, elementMetadata.Kind, elementMetadata.BindingId))
                structuralScene.AddLine(visible.A.X, visible.A.Z, visible.B.X, visible.B.Z, elementMetadata.Kind, elementMetadata.Owner)
            Next

            ' Only a successful projection is cached.
            cachedRevision = revision
            cachedResult = New SupportFrontProjectionResult(structuralScene, segments, revision, projection.QualityNotes, Nothing, True)
            Return cachedResult
        Catch ex As Exception
            Clear()
            Return Failure(revision, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Forces the next Project call with ready snapshots to recompute. It also runs on every
    ''' failure path.
    ''' </summary>
    Friend Sub Clear()
        cachedRevision = Nothing
        cachedResult = Nothing
    End Sub

    Private Shared Function ProjectDefault(capture As DrawingCore.SourceCapture) As DrawingCore.SupportHiddenLineProjectionResult
        Return DrawingCore.SupportHiddenLineGeometry.ProjectDetailed(capture.Frame, capture.Elements, DrawingCore.ProjectionKind.Front, -1, True)
    End Function

    ''' <summary>
    ''' A missing frame never matches. Origin and all three axes are compared component by
    ''' component.
    ''' </summary>
    Private Shared Function SameFrame(first As DrawingCore.SourceFrame, second As DrawingCore.SourceFrame) As Boolean
        Return first IsNot Nothing AndAlso second IsNot Nothing AndAlso SamePoint(first.Origin, second.Origin) AndAlso SamePoint(first.XAxis, second.XAxis) AndAlso SamePoint(first.YAxis, second.YAxis) AndAlso SamePoint(first.ZAxis, second.ZAxis)
    End Function

    Private Shared Function SamePoint(first As DrawingCore.ModelPoint3, second As DrawingCore.ModelPoint3) As Boolean
        ' Absolute tolerance of 1e-9 per component: 1.0 and 1.0000000005 match, 1.0 and
        ' 1.000000002 do not.
        Return Math.Abs(first.X - second.X) <= 1.0E-09 AndAlso Math.Abs(first.Y - second.Y) <= 1.0E-09 AndAlso Math.Abs(first.Z - second.Z) <= 1.0E-09
    End Function

    Private Shared Function ToWorld(frame As DrawingCore.SourceFrame, localPoint As DrawingCore.ModelPoint3) As DrawingCore.ModelPoint3
        ' World = Origin + x·XAxis + y·YAxis + z·ZAxis. For example, origin (10,0,0), XAxis
        ' (0,1,0), YAxis (1,0,0), ZAxis (0,0,1) and local (2,3,4) give world (13,2,4).
        Return New DrawingCore.ModelPoint3(frame.Origin.X + frame.XAxis.X * localPoint.X + frame.YAxis.X * localPoint.Y + frame.ZAxis.X * localPoint.Z, frame.Origin.Y + frame.XAxis.Y * localPoint.X + frame.YAxis.Y * localPoint.Y + frame.ZAxis.Y * localPoint.Z, frame.Origin.Z + frame.XAxis.Z * localPoint.X + frame.YAxis.Z * localPoint.Y + frame.ZAxis.Z * localPoint.Z)
    End Function

    ''' <summary>
    ''' Not ready, with an empty scene, no segments and no notes. A null message is replaced by
    ''' generic text.
    ''' </summary>
    Private Shared Function Failure(revision As String, message As String) As SupportFrontProjectionResult
        Return New SupportFrontProjectionResult(New SupportPreviewScene(), Array.Empty(Of SupportFrontWorldSegment)(), revision, Array.Empty(Of String)(), If(message, "Не удалось построить фронтальную проекцию."), False)
    End Function

    Private Shared Function EmptyReady(revision As String) As SupportFrontProjectionResult
        Return New SupportFrontProjectionResult(New SupportPreviewScene(), Array.Empty(Of SupportFrontWorldSegment)(), revision, Array.Empty(Of String)(), Nothing, True)
    End Function
End Class
