' Finds the element in a source capture that a stored reference points to, and classifies the
' outcome as Exact, ReplacementCandidate, Ambiguous, Incompatible or Missing. Resolve tries the
' raw element ID first and falls back to the semantic key only when no raw ID matches.
' IsCompatible is the shared test of scope, representation and logical kind used on both paths. A
' snapshot is returned only for Exact and ReplacementCandidate, and every other outcome carries an
' explanatory message.
Imports System.StringComparison

Namespace DrawingCore
    Public NotInheritable Class SourceReferenceResolver
        Private Sub New()
        End Sub

        Public Shared Function Resolve(ByVal reference As SourceElementReference, ByVal capture As SourceCapture) As ReferenceResolution
            If reference Is Nothing Then Throw New ArgumentNullException("reference")
            If capture Is Nothing Then Throw New ArgumentNullException("capture")
            ' A scope mismatch for the whole capture ends resolution before any element is looked
            ' at.
            If Not reference.Scope.Matches(capture.Scope) Then
                Return New ReferenceResolution(
                    ReferenceResolutionKind.Missing,
                    Nothing,
                    "Опора-источник не найдена в заданной области.")
            End If

            ' Raw matching checks only representation and raw ID, not scope or logical kind. A
            ' same-ID element of another kind is therefore reported below as Incompatible instead
            ' of being skipped.
            Dim rawMatches As New List(Of SourceElementSnapshot)()
            For Each element In capture.Elements
                If element.Reference.Representation = reference.Representation AndAlso
                    String.Equals(element.Reference.RawElementId, reference.RawElementId, Ordinal) Then

                    rawMatches.Add(element)
                End If
            Next

            ' Duplicate raw IDs within one representation are Ambiguous even when only one of them
            ' would be compatible.
            If rawMatches.Count > 1 Then
                Return New ReferenceResolution(
                    ReferenceResolutionKind.Ambiguous,
                    Nothing,
                    "Raw ID источника не уникален.")
            End If

            If rawMatches.Count = 1 Then
                Dim actual = rawMatches(0)
                If Not IsCompatible(reference, actual.Reference) Then
                    Return New ReferenceResolution(
                        ReferenceResolutionKind.Incompatible,
                        Nothing,
                        "Найденный raw ID имеет несовместимый тип или представление.")
                End If

                ' The recount uses the found element's semantic key, not the reference's, so Exact
                ' does not require the stored key to still match. The found element passed
                ' IsCompatible, so the count is at least 1, and any higher value means another
                ' compatible element shares its identity.
                Dim count = 0
                For Each element In capture.Elements
                    If IsCompatible(reference, element.Reference) AndAlso
                        String.Equals(element.Reference.SemanticKey, actual.Reference.SemanticKey, Ordinal) Then

                        count += 1
                    End If
                Next
                If count <> 1 Then
                    Return New ReferenceResolution(
                        ReferenceResolutionKind.Ambiguous,
                        Nothing,
                        "Текущая семантическая идентичность источника не уникальна.")
                End If

                Return New ReferenceResolution(ReferenceResolutionKind.Exact, actual, Nothing)
            End If

            ' Fallback when no raw ID matches. For example, a reference with raw ID "A" and key
            ' "k", checked against a capture holding only a compatible element "B" keyed "k",
            ' yields ReplacementCandidate carrying B, which the caller must confirm.
            Dim matches As New List(Of SourceElementSnapshot)()
            For Each element In capture.Elements
                If IsCompatible(reference, element.Reference) AndAlso
                    String.Equals(element.Reference.SemanticKey, reference.SemanticKey, Ordinal) Then

                    matches.Add(element)
                End If
            Next

            If matches.Count = 1 Then
                Return New ReferenceResolution(
                    ReferenceResolutionKind.ReplacementCandidate,
                    matches(0),
                    "Найден новый raw ID с той же семантической идентичностью; требуется подтверждение замены.")
            End If

            If matches.Count > 1 Then
                Return New ReferenceResolution(
                    ReferenceResolutionKind.Ambiguous,
                    Nothing,
                    "Семантической идентичности соответствует несколько источников.")
            End If

            Return New ReferenceResolution(ReferenceResolutionKind.Missing, Nothing, "Источник не найден.")
        End Function

        ''' <summary>
        ''' Semantic key and raw ID are left to the callers; this test covers only scope,
        ''' representation and an ordinal logical-kind match.
        ''' </summary>
        Private Shared Function IsCompatible(ByVal expected As SourceElementReference, ByVal actual As SourceElementReference) As Boolean
            Return expected.Scope.Matches(actual.Scope) AndAlso
                expected.Representation = actual.Representation AndAlso
                String.Equals(expected.LogicalKind, actual.LogicalKind, Ordinal)
        End Function
    End Class
End Namespace
