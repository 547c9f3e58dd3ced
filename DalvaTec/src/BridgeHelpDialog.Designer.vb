Partial Class BridgeHelpDialog
    Inherits Form

    Private ReadOnly SearchBox As TextBox
    Private ReadOnly TopicTree As TreeView
    Private ReadOnly ArticleIcon As PictureBox
    Private ReadOnly ArticleTitle As Label
    Private ReadOnly ArticleText As Label
    Private ReadOnly RibbonStatus As Label
    Private ReadOnly IllustrationView As BridgeHelpIllustrationView

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            BridgeHelpSelection.Clear()
            If ArticleIcon IsNot Nothing AndAlso ArticleIcon.Image IsNot Nothing Then
                Dim image As Image = ArticleIcon.Image
                ArticleIcon.Image = Nothing
                image.Dispose()
            End If
            If _treeImages IsNot Nothing Then
                _treeImages.Dispose()
            End If
            If _treeImageSources IsNot Nothing Then
                For Each sourceImage As Image In _treeImageSources
                    sourceImage.Dispose()
                Next
                _treeImageSources.Clear()
            End If
        End If

        MyBase.Dispose(disposing)
        If disposing AndAlso _ownedFonts IsNot Nothing Then
            For Each ownedFont As Font In _ownedFonts
                ownedFont.Dispose()
            Next
            _ownedFonts.Clear()
        End If
    End Sub
End Class
