''' <summary>
''' Holds four point sequences, a full guide and an active guide for each of the left and right
''' sides, fixed at construction. The constructor copies each input sequence into a new list and
''' wraps it with AsReadOnly. As a result, later changes to the caller's source collections do not
''' show through, and consumers cannot add or remove points through the properties. The point
''' objects themselves are shared, not cloned. A Nothing argument makes the List constructor throw
''' ArgumentNullException, and an empty sequence yields an empty guide.
''' </summary>
Public NotInheritable Class BridgeConeStandardSideExtensionResult
    Private ReadOnly _leftFullGuide As IReadOnlyList(Of BridgeConeDesignPoint)
    Private ReadOnly _rightFullGuide As IReadOnlyList(Of BridgeConeDesignPoint)
    Private ReadOnly _leftActiveGuide As IReadOnlyList(Of BridgeConeDesignPoint)
    Private ReadOnly _rightActiveGuide As IReadOnlyList(Of BridgeConeDesignPoint)

    Friend Sub New(ByVal leftFullGuide As IEnumerable(Of BridgeConeDesignPoint), ByVal rightFullGuide As IEnumerable(Of BridgeConeDesignPoint), ByVal leftActiveGuide As IEnumerable(Of BridgeConeDesignPoint), ByVal rightActiveGuide As IEnumerable(Of BridgeConeDesignPoint))
        _leftFullGuide = New List(Of BridgeConeDesignPoint)(leftFullGuide).AsReadOnly()
        _rightFullGuide = New List(Of BridgeConeDesignPoint)(rightFullGuide).AsReadOnly()
        _leftActiveGuide = New List(Of BridgeConeDesignPoint)(leftActiveGuide).AsReadOnly()
        _rightActiveGuide = New List(Of BridgeConeDesignPoint)(rightActiveGuide).AsReadOnly()
    End Sub

    Public ReadOnly Property LeftFullGuide As IReadOnlyList(Of BridgeConeDesignPoint)
        Get
            Return _leftFullGuide
        End Get
    End Property

    Public ReadOnly Property RightFullGuide As IReadOnlyList(Of BridgeConeDesignPoint)
        Get
            Return _rightFullGuide
        End Get
    End Property

    Public ReadOnly Property LeftActiveGuide As IReadOnlyList(Of BridgeConeDesignPoint)
        Get
            Return _leftActiveGuide
        End Get
    End Property

    Public ReadOnly Property RightActiveGuide As IReadOnlyList(Of BridgeConeDesignPoint)
        Get
            Return _rightActiveGuide
        End Get
    End Property
End Class
