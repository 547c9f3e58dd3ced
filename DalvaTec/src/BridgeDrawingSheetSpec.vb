''' <summary>
''' Row of virtual drawing sheets and positions of bridge views.
''' </summary>
Friend NotInheritable Class BridgeDrawingSheetSpec

    Private ReadOnly _placements As Double()

    Friend Sub New(ByVal sheetWidth As Double, ByVal sheetHeight As Double, ByVal placements As Double())
        Me.SheetWidth = sheetWidth
        Me.SheetHeight = sheetHeight
        ' The array is cloned so later changes to the caller's array do not move the views.
        Me._placements = CType(placements.Clone(), Double())
    End Sub

    ''' <summary> Sheet width in millimetres. </summary>
    Friend ReadOnly Property SheetWidth As Double

    ''' <summary> Sheet height in millimetres. </summary>
    Friend ReadOnly Property SheetHeight As Double

    ''' <summary> Each view is stored as left, bottom, width, height in millimetres and scale. </summary>
    Friend ReadOnly Property Placements As Double()
        Get
            ' A fresh copy is returned on each read, so callers cannot alter the stored
            ' placements.
            Return CType(Me._placements.Clone(), Double())
        End Get
    End Property

End Class
