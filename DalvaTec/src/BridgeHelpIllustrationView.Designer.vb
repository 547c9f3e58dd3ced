Partial Public NotInheritable Class BridgeHelpIllustrationView

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _image IsNot Nothing Then
            _image.Dispose()
            _image = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
