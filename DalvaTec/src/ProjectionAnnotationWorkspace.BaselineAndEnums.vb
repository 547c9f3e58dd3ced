''' <summary>
''' Явное состояние операции CAD-выбора проекционной аннотации вынесено в
''' отдельный контекст активной команды. Окно чертежа не участвует в создании
''' аннотаций: оно только предоставляет пространственный вход и отображение результата.
''' </summary>
Partial Friend NotInheritable Class ProjectionAnnotationWorkspace
    Implements IDisposable

    Partial Private NotInheritable Class DimensionBaseline
        ''' <summary>
        ''' These are extents along the baseline. They are written only inside DimensionBaseline
        ''' and read elsewhere through the properties below.
        ''' </summary>
        Private _MinimumAlong As Double
        Private _MaximumAlong As Double

        Friend ReadOnly Property MinimumAlong As Double
            Get
                Return _MinimumAlong
            End Get
        End Property

        Friend ReadOnly Property MaximumAlong As Double
            Get
                Return _MaximumAlong
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Selects which anchor a repick targets: the leader, the top level mark or the side level
    ''' mark.
    ''' </summary>
    Private Enum ProjectionAnnotationAnchorRepickKind
        Leader
        TopLevel
        SideLevel
    End Enum

    Private Enum ProjectionAnnotationPickOperation
        ' Существующее поведение делается явным состоянием, потому что несколько
        ' независимых переменных должны меняться вместе.
        None
        SemanticDimensionCreate
        ExactDimensionCreate
        ExactAutoAxisDimensionCreate
        ExactDimensionTerminal
        SemanticLeaderCreate
        ExactLeaderCreate
        ExactLeaderAnchor
        ExactLevelCreate
        ExactLevelAnchor
        FreeTextCreate
    End Enum

End Class
