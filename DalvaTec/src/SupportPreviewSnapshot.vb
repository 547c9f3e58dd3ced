''' <summary>
''' Carries the front, left and right preview scenes together with the section state and the front
''' and pile layout source snapshots.
''' </summary>
Friend NotInheritable Class SupportPreviewSnapshot
    Friend Property Front As SupportPreviewScene
    Friend Property Section As SupportSectionPreviewState
    Friend Property FrontSource As SupportFrontSourceSnapshot
    Friend Property Left As SupportPreviewScene
    Friend Property Right As SupportPreviewScene
    Friend Property PileLayout As PileLayoutSourceSnapshot
End Class
