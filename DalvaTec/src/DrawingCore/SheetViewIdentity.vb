' Maps each ProjectionKind to a reserved lowercase view id and validates view ids chosen by
' callers. An id must be non-blank, at most 128 characters long and made of legal XML characters.
' If it looks like a reserved id, it must be exactly the reserved id of its own view.
Imports System
Imports System.Xml

Namespace DrawingCore
Friend NotInheritable Class SheetViewIdentity
    Private Const MaximumViewIdLength As Integer = 128

    Private Sub New()
    End Sub

    Friend Shared Function CanonicalId(view As ProjectionKind) As String
        Select Case view
            Case ProjectionKind.Front
                Return "front"
            Case ProjectionKind.Top
                Return "top"
            Case ProjectionKind.Left
                Return "left"
            Case ProjectionKind.Isometric
                Return "isometric"
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(view))
        End Select
    End Function

    Friend Shared Function Validate(viewId As String, view As ProjectionKind) As String
        ' Called only for the exception it throws, so an undefined ProjectionKind is rejected
        ' before the id is examined.
        CanonicalId(view)
        If viewId Is Nothing Then
            Throw New ArgumentNullException(NameOf(viewId))
        End If
        If String.IsNullOrWhiteSpace(viewId) Then
            Throw New ArgumentException("Идентификатор вида не задан.", NameOf(viewId))
        End If
        If viewId.Length > MaximumViewIdLength Then
            Throw New ArgumentException("Идентификатор вида слишком длинный.", NameOf(viewId))
        End If

        Try
            XmlConvert.VerifyXmlChars(viewId)
        Catch ex As XmlException
            Throw New ArgumentException("Идентификатор вида содержит недопустимый XML-символ.", NameOf(viewId), ex)
        End Try

        For Each candidate In {
                ProjectionKind.Front,
                ProjectionKind.Top,
                ProjectionKind.Left,
                ProjectionKind.Isometric}
            Dim candidateId = CanonicalId(candidate)
            ' Trimming and ignoring case catch near matches. For view Front, "front" passes, while
            ' " Front" or "top" throws. Ids such as "section-1" match no reserved id and pass for
            ' any view.
            If String.Equals(viewId.Trim(), candidateId, StringComparison.OrdinalIgnoreCase) Then
                If view = candidate AndAlso String.Equals(viewId, candidateId, StringComparison.Ordinal) Then Exit For
                Throw New ArgumentException("Зарезервированный идентификатор вида не соответствует его ориентации.", NameOf(viewId))
            End If
        Next

        Return viewId
    End Function
End Class
End Namespace
