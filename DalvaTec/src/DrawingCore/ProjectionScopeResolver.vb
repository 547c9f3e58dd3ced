Namespace DrawingCore

''' <summary>
''' Tells whether a bridge offered by the drawing source is the one a drawing's scope names.
''' </summary>
Friend Module ProjectionScopeResolver
    Friend Function Matches(scope As SupportScope, item As SupportDrawingSelection) As Boolean
        Return scope IsNot Nothing AndAlso item IsNot Nothing AndAlso item.Scope.Matches(scope)
    End Function
End Module

End Namespace
