Namespace DrawingCore
''' <summary>
''' Пользовательские настройки выноски одного размера опоры.
''' </summary>
Public NotInheritable Class SupportDimensionSettings
    ''' <summary>
    ''' Создаёт настройки размера опоры.
    ''' </summary>
    ''' <param name="dimensionId">Стабильный идентификатор вычисляемого размера.</param>
    ''' <param name="visible">Показывать ли размерную линию и текст.</param>
    ''' <param name="offset">Смещение надписи в пространстве бумаги.</param>
    Public Sub New(dimensionId As String, visible As Boolean, offset As PaperPoint2)
        ' A null offset is rejected before any field is set.
        If offset Is Nothing Then Throw New ArgumentNullException(NameOf(offset))

        _DimensionId = ContractValidation.RequiredText(dimensionId, NameOf(dimensionId))
        _Visible = visible
        ' A new PaperPoint2 is built from X and Y, so the settings do not hold the caller's
        ' instance.
        _Offset = New PaperPoint2(offset.X, offset.Y)
    End Sub

    ''' <summary>
    ''' Идентифицирует шаблон выноски размера опоры.
    ''' </summary>
    Public ReadOnly Property DimensionId As String

    ''' <summary>
    ''' Возвращает явно заданное пользователем отображение размера.
    ''' </summary>
    Public ReadOnly Property Visible As Boolean

    ''' <summary>
    ''' Возвращает пользовательское смещение текста в миллиметрах бумаги.
    ''' </summary>
    Public ReadOnly Property Offset As PaperPoint2
End Class
End Namespace
