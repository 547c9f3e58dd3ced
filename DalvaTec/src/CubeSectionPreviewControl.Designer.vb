Partial Class CubeSectionPreviewControl
    Inherits Control

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _document IsNot Nothing Then
            _document.Dispose()
            _document = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
