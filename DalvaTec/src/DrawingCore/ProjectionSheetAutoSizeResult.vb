Namespace DrawingCore
''' <summary>
''' Результат автоподбора листа для ортогональных видов: формат страницы и настройки проекции.
''' </summary>
Public NotInheritable Class ProjectionSheetAutoSizeResult
    ''' <summary>
    ''' Both values are required; Nothing throws.
    ''' </summary>
    Public Sub New(ByVal pageFormat As SheetPageFormat, ByVal settings As ProjectionDrawingSettings)
        If pageFormat Is Nothing Then Throw New ArgumentNullException(NameOf(pageFormat))
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        Me.PageFormat = pageFormat
        Me.Settings = settings
    End Sub

    Public ReadOnly Property PageFormat As SheetPageFormat
    Public ReadOnly Property Settings As ProjectionDrawingSettings
End Class
End Namespace
