''' <summary>
''' Pairs left and right crest paths with lengths that BridgeConeCrestPathGeometry.Length computes
''' once at construction, from those paths rather than the full ones. An omitted full path falls
''' back to the same list as its path, so FullLeft and Left can share one list, and lengths are not
''' recomputed if a list changes later.
''' </summary>
Friend NotInheritable Class BridgeConeResolvedCrestPaths

    Friend Sub New(leftPath As List(Of BridgeConeDesignPoint), rightPath As List(Of BridgeConeDesignPoint), Optional fullLeftPath As List(Of BridgeConeDesignPoint) = Nothing, Optional fullRightPath As List(Of BridgeConeDesignPoint) = Nothing)
        Left = leftPath
        Right = rightPath
        FullLeft = If(fullLeftPath, leftPath)
        FullRight = If(fullRightPath, rightPath)
        LeftLength = BridgeConeCrestPathGeometry.Length(leftPath)
        RightLength = BridgeConeCrestPathGeometry.Length(rightPath)
    End Sub

    Friend ReadOnly Property Left As List(Of BridgeConeDesignPoint)
    Friend ReadOnly Property Right As List(Of BridgeConeDesignPoint)
    Friend ReadOnly Property FullLeft As List(Of BridgeConeDesignPoint)
    Friend ReadOnly Property FullRight As List(Of BridgeConeDesignPoint)
    Friend ReadOnly Property LeftLength As Double
    Friend ReadOnly Property RightLength As Double

End Class
