''' <summary>
''' Проверка входных числовых значений одной сборки моста.
''' </summary>
Public NotInheritable Class BuildValueValidation

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Calls reader once and returns True, setting value, only for a finite number. Otherwise it
    ''' returns False with a message prefixed by the value name and leaves value untouched.
    ''' </summary>
    Public Shared Function TryRequireFinite(reader As Func(Of Double?), valueName As String,
                                             ByRef value As Double,
                                             ByRef failureReason As String) As Boolean

        If reader Is Nothing Then
            failureReason = SafeValueName(valueName) & ": не задан способ чтения значения."
            Return False
        End If

        Dim rawValue As Double? = reader.Invoke()
        ' Nothing, NaN and both infinities are rejected with the same message.
        If Not rawValue.HasValue OrElse Double.IsNaN(rawValue.Value) OrElse Double.IsInfinity(rawValue.Value) Then
            failureReason = SafeValueName(valueName) & ": отметка отсутствует или не является конечным числом."
            Return False
        End If

        value = rawValue.Value
        ' A success clears any reason left from an earlier failed call.
        failureReason = Nothing
        Return True
    End Function

    ''' <summary>
    ''' A blank or whitespace-only name falls back to a generic label, so every message has a
    ''' prefix.
    ''' </summary>
    Private Shared Function SafeValueName(valueName As String) As String
        If Not String.IsNullOrWhiteSpace(valueName) Then Return valueName.Trim()
        Return "Значение"
    End Function

End Class

''' <summary>
''' Внутреннее исключение этапа сборки.
''' </summary>
Friend NotInheritable Class BuildStageException
    Inherits InvalidOperationException

    ''' <summary>
    ''' Stage, suggested action and source method travel with the exception for reporting.
    ''' </summary>
    Public ReadOnly Stage As String
    Public ReadOnly Reason As String
    Public ReadOnly SuggestedAction As String
    Public ReadOnly SourceMethod As String

    Public Sub New(stage As String, reason As String, suggestedAction As String,
                   sourceMethod As String, Optional innerException As Exception = Nothing)
        ' Reason also becomes the exception's Message, and any innerException keeps the underlying
        ' failure.
        MyBase.New(reason, innerException)
        Me.Stage = stage
        Me.Reason = reason
        Me.SuggestedAction = suggestedAction
        Me.SourceMethod = sourceMethod
    End Sub
End Class
