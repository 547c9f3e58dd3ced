Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace DrawingCore

    ''' <summary>
    ''' Единая formal revision-модель геометрии и внешнего вида плановой проекции, чтобы снимки и журналы редактирования проверяли полный итоговый
    ''' результат, а не только координаты или честно поддержанный вид примитива.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanGeometryRevision

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Защищать именно дугу окружности от подмены на сегментированную полилинию: обе формы дают геометрически сходный результат, но разные
        ''' persisted-примитивы и их последующее поведение.
        ''' </summary>
        Friend Shared Function CircleGeometry(ByVal circle As ProjectionPlanCirclePrimitive) As String
            ' No tag or count surrounds WriteRevision here, so the digest is exactly the SHA-256
            ' of the bytes that WriteRevision emits.
            If circle Is Nothing Then Throw New ArgumentNullException(NameOf(circle))
            Return Compute(Sub(writer As BinaryWriter)
                               circle.WriteRevision(writer)
                           End Sub)
        End Function

        ''' <summary>
        ''' Единственная revision-модель слоя проекции без зависимости от Topomatic-объектов: она включает и геометрию элементов, и применённый
        ''' внешний вид, поэтому одинаковая геометрия с другой ориентацией или цветом не ложно сохраняет сходство снимков.
        ''' </summary>
        Friend Shared Function Snapshot(ByVal features As IEnumerable(Of ProjectionPlanGeometryFeature),
                                       ByVal issues As IEnumerable(Of ProjectionPlanGeometryQualityIssue)) As String
            ' Ordinal sorting makes the snapshot independent of enumeration order. Duplicates are
            ' kept, so two identical features hash differently from one.
            Dim featureDigests = features.Select(AddressOf FeatureDigest).ToList()
            featureDigests.Sort(StringComparer.Ordinal)
            Dim issueDigests = issues.Select(AddressOf IssueDigest).ToList()
            issueDigests.Sort(StringComparer.Ordinal)
            Return Compute(Sub(writer As BinaryWriter)
                               ' BinaryWriter prefixes every string with its length, so
                               ' consecutive strings cannot merge into the same bytes. The tag
                               ' keeps this payload apart from the other digest kinds.
                               writer.Write("projection-plan-geometry-v1")
                               ' Counts precede each list, which fixes the boundary between
                               ' feature and issue digests. Moving a digest from one list to the
                               ' other changes the hash.
                               writer.Write(featureDigests.Count)
                               For Each digest In featureDigests
                                   writer.Write(digest)
                               Next

                               writer.Write(issueDigests.Count)
                               For Each digest In issueDigests
                                   writer.Write(digest)
                               Next
                           End Sub)
        End Function

        ''' <summary>
        ''' Дополнительная revision-гарантия для первой полноценной итерации: если геометрия элемента подменена с сохранением appearance fingerprint,
        ''' первый снимок или журнал редактирования хотя бы честно отмечают это.
        ''' </summary>
        Friend Shared Function FeatureGeometry(ByVal feature As ProjectionPlanGeometryFeature) As String
            If feature Is Nothing Then Throw New ArgumentNullException(NameOf(feature))
            ' Only primitives and anchor curves enter this digest. Keys, owners and appearance are
            ' left out, so it changes only with geometry.
            Dim primitiveDigests = feature.Primitives.Select(AddressOf PrimitiveDigest).ToList()
            primitiveDigests.Sort(StringComparer.Ordinal)
            Return Compute(Sub(writer As BinaryWriter)
                               writer.Write("projection-plan-feature-geometry-v1")
                               writer.Write(primitiveDigests.Count)
                               For Each digest In primitiveDigests
                                   writer.Write(digest)
                               Next
                               ' Unlike FeatureDigest, the anchor block is always written here,
                               ' with a zero count when empty and without a marker string.
                               WriteAnchorCurves(writer, feature.AnchorCurves)
                           End Sub)
        End Function

        Private Shared Function FeatureDigest(ByVal feature As ProjectionPlanGeometryFeature) As String
            Dim primitiveDigests = feature.Primitives.Select(AddressOf PrimitiveDigest).ToList()
            primitiveDigests.Sort(StringComparer.Ordinal)
            Return Compute(Sub(writer As BinaryWriter)
                               writer.Write("projection-plan-feature-v1")
                               ' BinaryWriter.Write(String) rejects Nothing. StableKey,
                               ' RawNativeId, SourceRole, EffectiveLinetypeName and
                               ' SourceStateFingerprint must therefore be set; only
                               ' CategorySubtypeKey is guarded.
                               writer.Write(feature.StableKey)
                               writer.Write(feature.RawNativeId)
                               writer.Write(feature.SourceRole)
                               ' Enums are hashed by their numeric value, so renumbering a member
                               ' changes every stored digest that uses it.
                               writer.Write(CInt(feature.SourceKind))
                               writer.Write(CInt(feature.OwnershipMode))
                               writer.Write(feature.OwnerSemanticKeys.Count)
                               ' Owner keys are not sorted, so their order is part of the
                               ' revision.
                               For Each ownerKey In feature.OwnerSemanticKeys
                                   writer.Write(ownerKey)
                               Next
                               writer.Write(feature.Appearance.EffectiveColorArgb)
                               WriteNumber(writer, feature.Appearance.EffectiveLineweightMillimetres)
                               writer.Write(feature.Appearance.EffectiveLinetypeName)
                               WriteNumber(writer, feature.Appearance.EffectiveLinetypeScale)
                               writer.Write(feature.Appearance.SourceStateFingerprint)
                               writer.Write(primitiveDigests.Count)
                               For Each digest In primitiveDigests
                                   writer.Write(digest)
                               Next
                               ' An absent optional block writes nothing. Each block starts with
                               ' its own marker string, so an anchor block cannot be read as a
                               ' subtype block or the reverse.
                               If feature.AnchorCurves.Count > 0 Then
                                   writer.Write("projection-plan-anchor-curves-v1")
                                   WriteAnchorCurves(writer, feature.AnchorCurves)
                               End If
                               If feature.CategorySubtypeKey IsNot Nothing Then
                                   writer.Write("projection-plan-category-subtype-v1")
                                   writer.Write(feature.CategorySubtypeKey)
                               End If
                           End Sub)
        End Function

        ''' <summary>
        ''' Кэш кривых элемента неотделим от его редактируемой геометрии: изменение только бита кривизны или линии-якоря должно обновлять
        ''' журнал изменения, а не быть маскировкой физически того же самого примитива.
        ''' </summary>
        Private Shared Sub WriteAnchorCurves(ByVal writer As BinaryWriter,
                                             ByVal anchorCurves As IReadOnlyList(Of ProjectionPlanAnchorCurve))
            writer.Write(anchorCurves.Count)
            For Each anchorCurve In anchorCurves
                writer.Write(anchorCurve.PrimitiveKey)
                writer.Write(PrimitiveDigest(anchorCurve.Primitive))
                ' A True elevation adds no bytes; only False writes the marker.
                If Not anchorCurve.HasPhysicalElevation Then
                    writer.Write("projection-plan-anchor-physical-elevation-false-v1")
                End If
            Next
        End Sub

        Private Shared Function PrimitiveDigest(ByVal primitive As ProjectionPlanPrimitive) As String
            Return Compute(Sub(writer As BinaryWriter)
                               primitive.WriteRevision(writer)
                           End Sub)
        End Function

        Private Shared Function IssueDigest(ByVal issue As ProjectionPlanGeometryQualityIssue) As String
            Return Compute(Sub(writer As BinaryWriter)
                               writer.Write("projection-plan-issue-v1")
                               writer.Write(issue.Code)
                               writer.Write(issue.Message)
                               ' The presence flag keeps an absent key distinct from any written
                               ' one. It also avoids passing Nothing to the writer, which would
                               ' throw.
                               writer.Write(issue.FeatureStableKey IsNot Nothing)
                               If issue.FeatureStableKey IsNot Nothing Then writer.Write(issue.FeatureStableKey)
                           End Sub)
        End Function

        ''' <summary>
        ''' Детерминированный digest без эвристического квантования: любая формальная разница публикуется и проверяется.
        ''' </summary>
        Friend Shared Function Compute(ByVal writePayload As Action(Of BinaryWriter)) As String
            Using stream As New MemoryStream()
                ' UTF-8 fixes the bytes of every string. Flush pushes buffered bytes into the
                ' stream before the stream is read for hashing.
                Using writer As New BinaryWriter(stream, Encoding.UTF8, True)
                    writePayload.Invoke(writer)
                    writer.Flush()
                End Using

                Using hasher As SHA256 = SHA256.Create()
                    Dim hash = hasher.ComputeHash(stream.ToArray())
                    ' 32 hash bytes give 64 lowercase hex characters. Invariant culture keeps the
                    ' text the same on every machine; for example, byte 10 becomes "0a".
                    Dim builder As New StringBuilder(hash.Length * 2)
                    For Each value As Byte In hash
                        builder.Append(value.ToString("x2", CultureInfo.InvariantCulture))
                    Next
                    Compute = builder.ToString()
                End Using
            End Using
        End Function

        Friend Shared Sub WritePoint(ByVal writer As BinaryWriter, ByVal point As ModelPoint3)
            WriteNumber(writer, point.X)
            WriteNumber(writer, point.Y)
            WriteNumber(writer, point.Z)
        End Sub

        Friend Shared Sub WriteNumber(ByVal writer As BinaryWriter, ByVal value As Double)
            ' В IEEE 754 положительный и отрицательный ноль представляют одно значение, но их двоичные
            ' представления различаются; приведение к единому нулю убирает это семантически пустое
            ' различие, сохраняя неквантованный round-trip digest для всех содержательных значений.
            If value = 0.0R Then value = 0.0R
            ' Numbers are hashed as round-trip text rather than raw bits, so 0.1 is written as
            ' "0.1". NaN and infinities are not rejected here and hash as their invariant names.
            writer.Write(value.ToString("R", CultureInfo.InvariantCulture))
        End Sub

    End Class
End Namespace
