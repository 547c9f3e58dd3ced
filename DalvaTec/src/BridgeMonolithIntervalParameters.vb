''' <summary>
''' Per-interval settings keyed by span and two row numbers, with three separately enabled parts
''' whose thickness, and for start and end also length, is automatic by default.
''' </summary>
Public NotInheritable Class BridgeMonolithIntervalParameters
    ''' <summary>
    ''' Must be given a non-blank value, unique in its list, before the store's contract check
    ''' accepts it.
    ''' </summary>
    Public Property Id As String = String.Empty
    Public Property SpanNumber As Integer
    Public Property LeftRowNumber As Integer
    Public Property RightRowNumber As Integer

    Public Property Type1Enabled As Boolean
    Public Property Type1FollowBeamEnds As Boolean = True
    Public Property Type1AutomaticThickness As Boolean = True
    Public Property Type1Thickness As Double

    Public Property StartEnabled As Boolean
    Public Property StartAutomaticLength As Boolean = True
    Public Property StartLength As Double
    Public Property StartAutomaticThickness As Boolean = True
    Public Property StartThickness As Double

    Public Property EndEnabled As Boolean
    Public Property EndAutomaticLength As Boolean = True
    Public Property EndLength As Double
    Public Property EndAutomaticThickness As Boolean = True
    Public Property EndThickness As Double

End Class
