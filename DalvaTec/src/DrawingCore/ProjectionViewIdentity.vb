' Maps the three supported orthogonal view kinds to their canonical ids and validates view ids
' supplied by callers. Validate accepts free-form ids for the front, top and left views. It keeps
' the reserved names tied to their own orientation and to their exact lowercase spelling.
Imports System.Xml

Namespace DrawingCore
''' <summary>
''' Канонические идентификаторы видов: ровно три ортогональных вида фиксированной ориентации.
''' </summary>
Friend NotInheritable Class ProjectionViewIdentity

    Private Const MaximumViewIdLength As Integer = 128

    ''' <summary>
    ''' Private constructor, so the class is used only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Front, Top and Left map to "front", "top" and "left"; any other kind, including Isometric,
    ''' throws.
    ''' </summary>
    Friend Shared Function CanonicalId(view As ProjectionKind) As String

        ContractValidation.ValidateEnum(view, NameOf(view))

        Select Case view
            Case ProjectionKind.Front : Return "front"
            Case ProjectionKind.Top : Return "top"
            Case ProjectionKind.Left : Return "left"
            Case Else
                Throw New ArgumentException(
                    "Поддерживаются только виды спереди, сверху и слева.",
                    NameOf(view))
        End Select

    End Function

    ''' <summary>
    ''' Checks run in a fixed order: null, blank, longer than 128 characters, characters not allowed
    ''' in XML, then the view kind, then the reserved names. The id is returned unchanged, without
    ''' trimming.
    ''' </summary>
    Friend Shared Function Validate(
                                       viewId As String,
                                       view As ProjectionKind,
                                       parameterName As String) As String

        If viewId Is Nothing Then Throw New ArgumentNullException(parameterName)

        If String.IsNullOrWhiteSpace(viewId) Then
            Throw New ArgumentException("Идентификатор вида не задан.", parameterName)
        End If

        If viewId.Length > MaximumViewIdLength Then
            Throw New ArgumentException(
                "Идентификатор вида слишком длинный.", parameterName)
        End If

        Try
            XmlConvert.VerifyXmlChars(viewId)
        Catch exception As XmlException
            Throw New ArgumentException(
                "Идентификатор вида содержит недопустимый XML-символ.",
                parameterName, exception)
        End Try

        ' Called only for its check: it throws unless view is Front, Top or Left.
        CanonicalId(view)

        Dim reserved = {
               ProjectionKind.Front,
               ProjectionKind.Top,
               ProjectionKind.Left,
               ProjectionKind.Isometric}
        Dim reservedIds = {
               "front",
               "top",
               "left",
               "isometric"}
        ' An id that equals a reserved name after trimming and ignoring case must be exactly that
        ' name and belong to the matching kind. So "top" with Front throws, "Top" or " top" with
        ' Top throws, and "isometric" in any casing always throws because Isometric was already
        ' rejected above.
        For index = 0 To reserved.Length - 1
            If String.Equals(viewId.Trim(),
                             reservedIds(index),
                             StringComparison.OrdinalIgnoreCase) Then
                If view <> reserved(index) OrElse _
                    Not String.Equals(viewId, reservedIds(index), StringComparison.Ordinal) Then

                    Throw New ArgumentException(
                        "Зарезервированный идентификатор вида не соответствует его ориентации.",
                        parameterName)
                End If
                Exit For
            End If
        Next

        Return viewId

    End Function

End Class

End Namespace
