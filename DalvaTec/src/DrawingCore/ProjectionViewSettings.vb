' Stores the immutable settings of one orthogonal view on a drawing sheet. These cover its id and
' kind, paper offset, hidden-line and section modes, the section plane's local coordinate, hatch,
' optional scale override, link to the front view, beam row, section designation, the view hosting
' the section line, and per-element section overrides. A chain of constructors fills in defaults
' and ends in one constructor that validates everything. That constructor sorts the overrides into
' a canonical order, which lets SemanticallyEquals compare them by position; IncludesModel reads
' them to decide whether a model element is drawn.
Imports System.Xml
Imports System.Collections.ObjectModel

Namespace DrawingCore
''' <summary>
''' Настройки одного ортогонального вида (спереди, сверху или слева):
''' тип проекции не включает изометрию, сечение задаётся в локальных координатах вида.
''' </summary>
Public NotInheritable Class ProjectionViewSettings

    ''' <summary>
    ''' Sorted, duplicate-free snapshot of the overrides, built by the full constructor and exposed
    ''' through SectionElements.
    ''' </summary>
    Private ReadOnly sectionElementsValue As ReadOnlyCollection(Of ProjectionSectionElementOverride)
    Private _ViewId As String

    ''' <summary>
    ''' Each shorter constructor forwards to the next longer one and supplies defaults in turn: no
    ''' section element overrides, no scale override, not linked to the front view, no beam row, the
    ''' canonical id of the view kind, then the default designation and section-line host.
    ''' </summary>
    Public Sub New(
        view As ProjectionKind,
        enabled As Boolean,
        paperOffset As PaperPoint2,
        hiddenMode As ProjectionHiddenLineMode,
        sectionMode As ProjectionSectionMode,
        localCoordinateMetres As Double,
        sectionHatch As SupportHatchSettings)

        Me.New(view, enabled, paperOffset, hiddenMode,
               sectionMode, localCoordinateMetres, sectionHatch,
               Array.Empty(Of ProjectionSectionElementOverride)(), Nothing)

    End Sub

    Public Sub New(
        view As ProjectionKind,
        enabled As Boolean,
        paperOffset As PaperPoint2,
        hiddenMode As ProjectionHiddenLineMode,
        sectionMode As ProjectionSectionMode,
        localCoordinateMetres As Double,
        sectionHatch As SupportHatchSettings,
        sectionElements As IEnumerable(Of ProjectionSectionElementOverride))

        Me.New(view, enabled, paperOffset, hiddenMode,
               sectionMode, localCoordinateMetres, sectionHatch,
               sectionElements, Nothing)

    End Sub

    Public Sub New(
        view As ProjectionKind,
        enabled As Boolean,
        paperOffset As PaperPoint2,
        hiddenMode As ProjectionHiddenLineMode,
        sectionMode As ProjectionSectionMode,
        localCoordinateMetres As Double,
        sectionHatch As SupportHatchSettings,
        sectionElements As IEnumerable(Of ProjectionSectionElementOverride),
        scaleDenominatorOverride As Double?)

        Me.New(view, enabled, paperOffset, hiddenMode,
               sectionMode, localCoordinateMetres, sectionHatch,
               sectionElements, scaleDenominatorOverride, False)

    End Sub

    Public Sub New(
        view As ProjectionKind,
        enabled As Boolean,
        paperOffset As PaperPoint2,
        hiddenMode As ProjectionHiddenLineMode,
        sectionMode As ProjectionSectionMode,
        localCoordinateMetres As Double,
        sectionHatch As SupportHatchSettings,
        sectionElements As IEnumerable(Of ProjectionSectionElementOverride),
        scaleDenominatorOverride As Double?,
        linkedToFront As Boolean)

        Me.New(view, enabled, paperOffset, hiddenMode,
               sectionMode, localCoordinateMetres, sectionHatch,
               sectionElements, scaleDenominatorOverride,
               linkedToFront, Nothing)

    End Sub

    Public Sub New(
        view As ProjectionKind,
        enabled As Boolean,
        paperOffset As PaperPoint2,
        hiddenMode As ProjectionHiddenLineMode,
        sectionMode As ProjectionSectionMode,
        localCoordinateMetres As Double,
        sectionHatch As SupportHatchSettings,
        sectionElements As IEnumerable(Of ProjectionSectionElementOverride),
        scaleDenominatorOverride As Double?,
        linkedToFront As Boolean,
        beamRowNumber As Integer?)

        ' CanonicalId runs here, before the main validation, so an unsupported kind such as
        ' Isometric throws from this call whenever the id is derived.
        Me.New(ProjectionViewIdentity.CanonicalId(view),
               view, enabled, paperOffset, hiddenMode,
               sectionMode, localCoordinateMetres, sectionHatch,
               sectionElements, scaleDenominatorOverride,
               linkedToFront, beamRowNumber)

    End Sub

    Public Sub New(
        viewId As String,
        view As ProjectionKind,
        enabled As Boolean,
        paperOffset As PaperPoint2,
        hiddenMode As ProjectionHiddenLineMode,
        sectionMode As ProjectionSectionMode,
        localCoordinateMetres As Double,
        sectionHatch As SupportHatchSettings,
        sectionElements As IEnumerable(Of ProjectionSectionElementOverride),
        scaleDenominatorOverride As Double?,
        linkedToFront As Boolean,
        beamRowNumber As Integer?)

        ' Defaults depend on the kind: Front gets designation "1" with host "top", Left gets "2"
        ' with host "top", and Top gets "3" with host "front".
        Me.New(viewId, view, enabled, paperOffset, hiddenMode,
               sectionMode, localCoordinateMetres, sectionHatch,
               sectionElements, scaleDenominatorOverride,
               linkedToFront, beamRowNumber,
               DefaultSectionDesignation(view),
               DefaultSectionCutHostViewId(view))

    End Sub

    Public Sub New(
        viewId As String,
        view As ProjectionKind,
        enabled As Boolean,
        paperOffset As PaperPoint2,
        hiddenMode As ProjectionHiddenLineMode,
        sectionMode As ProjectionSectionMode,
        localCoordinateMetres As Double,
        sectionHatch As SupportHatchSettings,
        sectionElements As IEnumerable(Of ProjectionSectionElementOverride),
        scaleDenominatorOverride As Double?,
        linkedToFront As Boolean,
        beamRowNumber As Integer?,
        sectionDesignation As String,
        sectionCutHostViewId As String)

        ' Argument checks run before any field is assigned, except the view id, designation and
        ' host id, which are validated as they are assigned. A failure in any of them still throws
        ' out of the constructor, so no instance is returned.
        ContractValidation.ValidateEnum(view, NameOf(view))
        If view <> ProjectionKind.Front AndAlso
            view <> ProjectionKind.Top AndAlso
            view <> ProjectionKind.Left Then _
            Throw New ArgumentException(
                "Поддерживаются только виды спереди, сверху и слева.", NameOf(view))
        ' A Front view cannot be linked to the front view; the other kinds may be linked or not.
        If view = ProjectionKind.Front AndAlso linkedToFront Then _
            Throw New ArgumentException(
                "Главный вид не может быть связан сам с собой.", NameOf(linkedToFront))

        If paperOffset Is Nothing Then Throw New ArgumentNullException(NameOf(paperOffset))
        ContractValidation.ValidateEnum(hiddenMode, NameOf(hiddenMode))
        ContractValidation.ValidateEnum(sectionMode, NameOf(sectionMode))
        ' A beam row number is required exactly when the mode is BeamRowSectionOnly, and that mode
        ' is allowed only for Front. For example, Front with that mode and row 2 passes, while Top
        ' with that mode, or any other mode given a row, throws.
        If sectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
            If view <> ProjectionKind.Front Then _
                Throw New ArgumentException(
                    "Продольное сечение ряда доступно только для главного вида.",
                    NameOf(sectionMode))
            If Not beamRowNumber.HasValue Then _
                Throw New ArgumentException(
                    "Для продольного сечения ряда требуется номер ряда.",
                    NameOf(beamRowNumber))
        ElseIf beamRowNumber.HasValue Then
            Throw New ArgumentException(
                "Номер ряда допустим только для продольного сечения ряда.",
                NameOf(beamRowNumber))
        End If
        ContractValidation.Finite(localCoordinateMetres, NameOf(localCoordinateMetres))
        If sectionHatch Is Nothing Then Throw New ArgumentNullException(NameOf(sectionHatch))
        If sectionElements Is Nothing Then Throw New ArgumentNullException(NameOf(sectionElements))
        ' When given, the scale override must be greater than zero; Nothing means the view sets no
        ' override of its own.
        If scaleDenominatorOverride.HasValue Then
            ContractValidation.Finite(scaleDenominatorOverride.Value, NameOf(scaleDenominatorOverride))
            If scaleDenominatorOverride.Value <= 0.0 Then _
                Throw New ArgumentOutOfRangeException(NameOf(scaleDenominatorOverride))
        End If

        ' ToList copies the caller's sequence, so sorting and storing the list never touch the
        ' original.
        Dim [overrides] As List(Of ProjectionSectionElementOverride) =
            sectionElements.ToList()
        ' A Nothing entry is rejected before sorting, since the sort reads each item's Reference.
        If [overrides].Any(Function(item) item Is Nothing) Then _
            Throw New ArgumentException(
                "Коллекция содержит пустую настройку элемента разреза.", NameOf(sectionElements))
        ' Sorting by CompareReferences puts equal references next to each other, so one pass over
        ' neighbours finds any duplicate. It also means settings built from the same overrides in
        ' different input orders hold identical lists.
        [overrides].Sort(
            Function(left, right) ProjectionSectionElementOverride.CompareReferences(
            left.Reference, right.Reference))
        ' Duplicates are judged by reference only, so two overrides for the same element with
        ' different flags still throw.
        For index = 1 To [overrides].Count - 1
            If ProjectionSectionElementOverride.FullReferenceEquals(
                [overrides](index - 1).Reference,
                [overrides](index).Reference) Then

                Throw New ArgumentException(
                    "Настройка элемента разреза повторяется.",
                    NameOf(sectionElements))
            End If
        Next

        ' The id is checked against the kind here: a custom id is accepted for any of the three
        ' kinds, but a reserved one must match it exactly.
        _ViewId = ProjectionViewIdentity.Validate(
            viewId, view, NameOf(viewId))
        _View = view
        _Enabled = enabled
        _PaperOffset = paperOffset
        _HiddenMode = hiddenMode
        _SectionMode = sectionMode
        _LocalCoordinateMetres = localCoordinateMetres
        _SectionHatch = sectionHatch
        _ScaleDenominatorOverride = scaleDenominatorOverride
        _LinkedToFront = linkedToFront
        _BeamRowNumber = beamRowNumber
        _SectionDesignation =
            ValidateSectionDesignation(sectionDesignation, NameOf(sectionDesignation))
        _SectionCutHostViewId =
            ValidateSectionCutHostViewId(sectionCutHostViewId, NameOf(sectionCutHostViewId))

        ' Wrapping the private list lets SectionElements expose it without letting callers add,
        ' remove or reorder overrides.
        sectionElementsValue = New ReadOnlyCollection(
            Of ProjectionSectionElementOverride)([overrides])
    End Sub

    Public ReadOnly Property ViewId As String
        Get
            Return _ViewId
        End Get
    End Property
    Public ReadOnly Property View As ProjectionKind
    Public ReadOnly Property Enabled As Boolean
    Public ReadOnly Property PaperOffset As PaperPoint2
    Public ReadOnly Property HiddenMode As ProjectionHiddenLineMode
    Public ReadOnly Property SectionMode As ProjectionSectionMode
    Public ReadOnly Property LocalCoordinateMetres As Double
    Public ReadOnly Property SectionHatch As SupportHatchSettings
    Public ReadOnly Property ScaleDenominatorOverride As Double?
    Public ReadOnly Property LinkedToFront As Boolean
    Public ReadOnly Property BeamRowNumber As Integer?
    Public ReadOnly Property SectionDesignation As String
    Public ReadOnly Property SectionCutHostViewId As String

    Public ReadOnly Property SectionElements As _
        IReadOnlyList(Of ProjectionSectionElementOverride)
        Get
            Return sectionElementsValue
        End Get
    End Property

    ''' <summary>
    ''' Returns False for Nothing. An element with no override is included by default; when it has
    ''' one, its VisibleInView flag decides, and IncludeInSection and AllowCut play no part.
    ''' </summary>
    Friend Function IncludesModel(
        reference As SourceElementReference) As Boolean

        If reference Is Nothing Then Return False
        Dim item = SectionElements.FirstOrDefault(
            Function(candidate) ProjectionSectionElementOverride.
                FullReferenceEquals(candidate.Reference, reference))
        Return item Is Nothing OrElse item.VisibleInView

    End Function

    ''' <summary>
    ''' Compares every stored value, the hatch through its Enabled, AngleDegrees and SpacingMm, and
    ''' then the overrides pairwise by position. Strings compare ordinally and doubles compare
    ''' exactly.
    ''' </summary>
    Public Function SemanticallyEquals(other As ProjectionViewSettings) As Boolean

        If other Is Nothing OrElse
            Not String.Equals(ViewId, other.ViewId, StringComparison.Ordinal) OrElse
            View <> other.View OrElse
            Enabled <> other.Enabled OrElse
            PaperOffset.X <> other.PaperOffset.X OrElse
            PaperOffset.Y <> other.PaperOffset.Y OrElse
            HiddenMode <> other.HiddenMode OrElse
            SectionMode <> other.SectionMode OrElse
            LocalCoordinateMetres <> other.LocalCoordinateMetres OrElse
            Not Nullable.Equals(
                ScaleDenominatorOverride,
                other.ScaleDenominatorOverride) OrElse
            LinkedToFront <> other.LinkedToFront OrElse
            Not Nullable.Equals(BeamRowNumber, other.BeamRowNumber) OrElse
            Not String.Equals(
                SectionDesignation,
                other.SectionDesignation,
                StringComparison.Ordinal) OrElse
            Not String.Equals(
                SectionCutHostViewId,
                other.SectionCutHostViewId,
                StringComparison.Ordinal) OrElse
            SectionHatch.Enabled <> other.SectionHatch.Enabled OrElse
            SectionHatch.AngleDegrees <> other.SectionHatch.AngleDegrees OrElse
            SectionHatch.SpacingMm <> other.SectionHatch.SpacingMm OrElse
            SectionElements.Count <> other.SectionElements.Count Then _
            Return False

        ' Positional comparison is enough because the constructor stores overrides in the order
        ' CompareReferences defines.
        For index = 0 To SectionElements.Count - 1
            If Not SectionElements(index).SemanticallyEquals(
                other.SectionElements(index)) Then _
                Return False
        Next
        Return True

    End Function

    ''' <summary>
    ''' Any kind other than Top and Left, including Front, gets "1".
    ''' </summary>
    Private Shared Function DefaultSectionDesignation(
                                                         view As ProjectionKind) As String

        Select Case view
            Case ProjectionKind.Top : Return "3"
            Case ProjectionKind.Left : Return "2"
            Case Else : Return "1"
        End Select

    End Function

    ''' <summary>
    ''' The section line of a Top view is hosted on "front"; every other kind uses "top".
    ''' </summary>
    Private Shared Function DefaultSectionCutHostViewId(
                                                           view As ProjectionKind) As String

        If view = ProjectionKind.Top Then
            Return "front"
        End If
        Return "top"

    End Function

    ''' <summary>
    ''' Requires 1 to 32 characters, each a letter or digit as Char.IsLetterOrDigit defines it, so
    ''' non-Latin letters pass. "A1" passes, while "A-1" and "" throw.
    ''' </summary>
    Private Shared Function ValidateSectionDesignation(
                                                          value As String,
                                                          parameterName As String) As String

        If value Is Nothing Then Throw New ArgumentNullException(parameterName)
        If value.Length < 1 OrElse value.Length > 32 OrElse
            value.Any(Function(character) Not Char.IsLetterOrDigit(character)) Then _
            Throw New ArgumentException(
                "Обозначение сечения должно содержать от 1 до 32 букв или цифр.",
                parameterName)
        Return value

    End Function

    ''' <summary>
    ''' Accepts non-blank custom ids of up to 128 XML-valid characters and, unlike
    ''' ProjectionViewIdentity.Validate, does not tie the id to a view kind. Reserved names must be
    ''' written exactly as "front", "top" or "left".
    ''' </summary>
    Private Shared Function ValidateSectionCutHostViewId(
                                                            value As String,
                                                            parameterName As String) As String

        If value Is Nothing Then Throw New ArgumentNullException(parameterName)
        If String.IsNullOrWhiteSpace(value) Then _
            Throw New ArgumentException("Вид линии сечения не задан.", parameterName)
        ' The 128-character limit equals MaximumViewIdLength in ProjectionViewIdentity but is
        ' written here as a literal.
        If value.Length > 128 Then _
            Throw New ArgumentException(
                "Идентификатор вида линии сечения слишком длинный.",
                parameterName)
        Try
            XmlConvert.VerifyXmlChars(value)
        Catch exception As XmlException
            Throw New ArgumentException(
                "Идентификатор вида линии сечения содержит недопустимый XML-символ.",
                parameterName,
                exception)
        End Try
        ' A value such as "Top" or " front " throws, while "top" passes.
        For Each reservedId In {"front", "top", "left"}
            If String.Equals(
                value.Trim(),
                reservedId,
                StringComparison.OrdinalIgnoreCase) AndAlso
                Not String.Equals(
                    value,
                    reservedId,
                    StringComparison.Ordinal) Then

                Throw New ArgumentException(
                    "Зарезервированный идентификатор вида должен использовать точное написание.",
                    parameterName)
            End If
        Next
        ' Any casing of "isometric", with or without surrounding spaces, throws, so the host id
        ' never names the isometric view.
        If String.Equals(
            value.Trim(),
            "isometric",
            StringComparison.OrdinalIgnoreCase) Then

            Throw New ArgumentException(
                "Зарезервированный идентификатор вида недопустим.",
                parameterName)
        End If
        Return value

    End Function

End Class

End Namespace
