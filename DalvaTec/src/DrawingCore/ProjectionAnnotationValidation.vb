' Shared argument checks for the projection annotation contracts. Text fields are checked for
' presence, length and XML-valid characters. Dimension keys are split into a fixed set of
' automatic keys and manual keys that carry a "user:" prefix. Source element references are
' validated, compared for equality and ordered. Every text check goes through ValidateText, which
' either throws ArgumentException with the caller's parameter name or returns the input unchanged.
' The view helpers reject isometric views, report which semantic axes a view can dimension, and
' make sure section and intersection anchors belong to the view being annotated.
Imports System.Xml

Namespace DrawingCore
  Friend NotInheritable Class ProjectionAnnotationValidation
    Private Const MaximumIdentifierLength As Integer = 128
    Private Const MaximumReferenceFieldLength As Integer = 1024
    Private Const MaximumTextLength As Integer = 2000

    ''' <summary>
    ''' A null witness passes, and only section contour points and projected intersections are
    ''' checked. For those two kinds, both the ordinal view id and the view kind must equal the
    ''' arguments, so the same kind under a different id is rejected.
    ''' </summary>
    Friend Shared Sub ValidateSectionWitnessView(ByVal witness As ProjectionAnchorWitness, ByVal viewId As String, ByVal view As ProjectionKind, ByVal parameterName As String)
      If witness IsNot Nothing Then
        If witness.Kind = ProjectionAnchorKind.SectionContourPoint Then
          Dim contourPoint As ProjectionSectionContourPointAnchorPayload = witness.SectionContourPoint
          If Not String.Equals(contourPoint.ViewId, viewId, StringComparison.Ordinal) OrElse contourPoint.View <> view Then
            Throw New ArgumentException("Секционный якорь относится к другому виду.", parameterName)
          End If
        ElseIf witness.Kind = ProjectionAnchorKind.ProjectedIntersection Then
          Dim intersection As ProjectionProjectedIntersectionAnchorPayload = witness.ProjectedIntersection
          If Not String.Equals(intersection.ViewId, viewId, StringComparison.Ordinal) OrElse intersection.View <> view Then
            Throw New ArgumentException("Пересечение относится к другому виду.", parameterName)
          End If
        End If
      End If
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Identifiers must be non-blank, at most 128 characters and free of characters XML cannot
    ''' carry. The string is returned as passed, without trimming.
    ''' </summary>
    Friend Shared Function Identifier(ByVal value As String, ByVal parameterName As String) As String
      Return ValidateText(value, parameterName, MaximumIdentifierLength, True)
    End Function

    ''' <summary>
    ''' Проверяет ключ размера, создаваемого Drawing Core по семантике модели.
    ''' </summary>
    ''' <param name="value">Проверяемый ключ автоматического размера.</param>
    ''' <param name="parameterName">Имя параметра для сообщения об ошибке.</param>
    Friend Shared Sub AutomaticDimensionKey(ByVal value As String, ByVal parameterName As String)
      If Not IsAutomaticDimensionKey(value) Then
        Throw New ArgumentException("Неизвестный ключ автоматического размера.", parameterName)
      End If
    End Sub

    ''' <summary>
    ''' Проверяет ключ размера, пришедший от автоматического генератора или ручного редактора.
    ''' </summary>
    ''' <param name="value">Проверяемый ключ размера или ручного префикса <c>user:</c>.</param>
    ''' <param name="parameterName">Имя параметра для сообщения об ошибке.</param>
    Friend Shared Sub DimensionKey(ByVal value As String, ByVal parameterName As String)
      ' Automatic keys pass at once. Anything else must be a well-formed manual key, and the
      ' extracted id is discarded.
      If IsAutomaticDimensionKey(value) Then Return
      ManualDimensionId(value, parameterName)
    End Sub

    ''' <summary>
    ''' Извлекает внешний идентификатор ручного размера в том же регистре, что и основной редактор.
    ''' </summary>
    ''' <param name="value">Проверяемый ключ ручного размера.</param>
    ''' <param name="parameterName">Имя параметра для сообщения об ошибке.</param>
    ''' <returns>Внешний идентификатор размера без префикса <c>user:</c>.</returns>
    Friend Shared Function ManualDimensionId(ByVal value As String, ByVal parameterName As String) As String
      ' Automatic keys return Nothing rather than raising an error, so the return value tells
      ' callers which kind of key they have.
      If IsAutomaticDimensionKey(value) Then Return Nothing
      If value Is Nothing OrElse
         Not value.StartsWith("user:", StringComparison.Ordinal) Then
        Throw New ArgumentException("Неизвестный ключ размера.", parameterName)
      End If
      ' The prefix test is ordinal, so "User:x" fails. The 128-character limit applies only to the
      ' part after the prefix. For example, "user:D-17" returns "D-17", while "user:" on its own
      ' leaves an empty id that Identifier rejects.
      Return Identifier(value.Substring("user:".Length), parameterName)
    End Function

    Private Shared Function IsAutomaticDimensionKey(ByVal value As String) As Boolean
      ' Only these six keys are automatic. A null value matches none of them.
      Select Case value
        Case "gabarit-plan-x", "gabarit-plan-y", "gabarit-part-x", "gabarit-part-z", "gabarit-part-top-x", "gabarit-part-y"
          Return True
        Case Else
          Return False
      End Select
    End Function

    Friend Shared Function RequiredText(ByVal value As String, ByVal parameterName As String) As String
      Return ValidateText(value, parameterName, MaximumTextLength, True)
    End Function

    ''' <summary>
    ''' Null passes through as Nothing. Empty or whitespace text is kept, but it is still limited to
    ''' 2000 characters and to XML-valid characters.
    ''' </summary>
    Friend Shared Function OptionalText(ByVal value As String, ByVal parameterName As String) As String
      If value Is Nothing Then Return Nothing
      Return ValidateText(value, parameterName, MaximumTextLength, False)
    End Function

    ''' <summary>
    ''' Each of the five text fields must be non-blank and at most 1024 characters. Every failure
    ''' reports the same parameter name, so the message does not say which field failed.
    ''' Representation is not checked here.
    ''' </summary>
    Friend Shared Sub SourceReference(ByVal value As SourceElementReference, ByVal parameterName As String)
      If value Is Nothing Then Throw New ArgumentNullException(parameterName)
      ValidateText(value.Scope.BridgeId, parameterName, MaximumReferenceFieldLength, True)
      ValidateText(value.Scope.SupportAxisRawId, parameterName, MaximumReferenceFieldLength, True)
      ValidateText(value.RawElementId, parameterName, MaximumReferenceFieldLength, True)
      ValidateText(value.SemanticKey, parameterName, MaximumReferenceFieldLength, True)
      ValidateText(value.LogicalKind, parameterName, MaximumReferenceFieldLength, True)
    End Sub

    Friend Shared Sub OrthographicView(ByVal value As ProjectionKind, ByVal parameterName As String)
      ContractValidation.ValidateEnum(value, parameterName)
      ' After the enum check only Isometric is refused, so any other value that passes that check
      ' counts as orthographic.
      If value = ProjectionKind.Isometric Then Throw New ArgumentException("Аннотация поддерживает только ортогональные виды.", parameterName)
    End Sub

    Friend Shared Function IsDimensionAxisAvailable(ByVal view As ProjectionKind, ByVal axis As SemanticAxis) As Boolean
      ' Each view allows exactly two axes: Front allows X and Z, Top allows X and Y, and Left
      ' allows Y and Z. For example, Top with Z returns False, and any other view returns False
      ' for every axis.
      Select Case view
        Case ProjectionKind.Front
          Return axis = SemanticAxis.X OrElse axis = SemanticAxis.Z
        Case ProjectionKind.Top
          Return axis = SemanticAxis.X OrElse axis = SemanticAxis.Y
        Case ProjectionKind.Left
          Return axis = SemanticAxis.Y OrElse axis = SemanticAxis.Z
        Case Else
          Return False
      End Select
    End Function

    Friend Shared Function ReferencesEqual(ByVal left As SourceElementReference, ByVal right As SourceElementReference) As Boolean
      ' A null on either side gives False, so two nulls are not equal. Scope equality is delegated
      ' to Scope.Matches, and the three keys are compared ordinally.
      Return left IsNot Nothing AndAlso right IsNot Nothing AndAlso
        left.Scope.Matches(right.Scope) AndAlso
        String.Equals(left.RawElementId, right.RawElementId, StringComparison.Ordinal) AndAlso
        String.Equals(left.SemanticKey, right.SemanticKey, StringComparison.Ordinal) AndAlso
        String.Equals(left.LogicalKind, right.LogicalKind, StringComparison.Ordinal) AndAlso
        left.Representation = right.Representation
    End Function

    ''' <summary>
    ''' Neither argument may be null. The field order differs from ReferencesEqual, with SemanticKey
    ''' compared last. Under List.Sort, references that compare equal may not keep their input
    ''' order.
    ''' </summary>
    Friend Shared Function CompareReferences(ByVal left As SourceElementReference, ByVal right As SourceElementReference) As Integer
      Dim comparison As Integer = StringComparer.Ordinal.Compare(left.Scope.BridgeId, right.Scope.BridgeId)
      If comparison <> 0 Then Return comparison
      comparison = StringComparer.Ordinal.Compare(left.Scope.SupportAxisRawId, right.Scope.SupportAxisRawId)
      If comparison <> 0 Then Return comparison
      comparison = StringComparer.Ordinal.Compare(left.RawElementId, right.RawElementId)
      If comparison <> 0 Then Return comparison
      comparison = StringComparer.Ordinal.Compare(left.LogicalKind, right.LogicalKind)
      If comparison <> 0 Then Return comparison
      comparison = left.Representation.CompareTo(right.Representation)
      If comparison <> 0 Then Return comparison
      Return StringComparer.Ordinal.Compare(left.SemanticKey, right.SemanticKey)
    End Function

    Private Shared Function ValidateText(ByVal value As String, ByVal parameterName As String, ByVal maximumLength As Integer, ByVal requireNonWhitespace As Boolean) As String
      ' AndAlso binds tighter than OrElse, so null is always rejected. Empty or whitespace text is
      ' rejected only when requireNonWhitespace is True.
      If value Is Nothing OrElse requireNonWhitespace AndAlso String.IsNullOrWhiteSpace(value) Then
        Throw New ArgumentException("Текстовое значение не задано.", parameterName)
      End If
      ' Length counts UTF-16 code units, so a character outside the Basic Multilingual Plane uses
      ' two of the allowed units.
      If value.Length > maximumLength Then
        Throw New ArgumentException("Текстовое значение слишком длинное.", parameterName)
      End If
      Try
        ' VerifyXmlChars throws on characters that XML does not allow, such as control characters
        ' below U+0020 other than tab, line feed and carriage return. The resulting XmlException
        ' is kept as the inner exception.
        XmlConvert.VerifyXmlChars(value)
      Catch exception As XmlException
        Throw New ArgumentException("Текст содержит недопустимый XML-символ.", parameterName, exception)
      End Try
      Return value
    End Function

  End Class
End Namespace
