' Validated, immutable definitions for drawing sheets and sets of sheets. SheetTitleMetadata holds
' nine title-block text fields, and SheetRenderSpec fixes one sheet's format, title profile and
' position within its set. WorkingDrawingPageDefinition binds projection settings and annotations
' to a named page, and WorkingDrawingBookDefinition collects 1 to 50 pages with unique ids. Every
' constructor throws on invalid input, and the With* methods go back through the full constructor,
' so any existing instance has passed all checks. Each SemanticallyEquals compares field by field
' and hands nested parts to their own SemanticallyEquals.
Imports System.Linq
Imports System.Xml

Namespace DrawingCore
Public NotInheritable Class SheetTitleMetadata
    ''' <summary>
    ''' There is a per-field limit and a combined limit. Nine fields at the per-field maximum would
    ''' total 2304 characters, so the combined limit can reject input whose fields each pass on
    ''' their own.
    ''' </summary>
    Private Const MaximumFieldLength As Integer = 256
    Private Const MaximumTotalLength As Integer = 2048

    Private _ProjectName As String
    Private _ObjectName As String
    Private _Stage As String
    Private _DevelopedBy As String
    Private _CheckedBy As String
    Private _NormControl As String
    Private _ApprovedBy As String
    Private _DateText As String
    Private _InventoryNumber As String

    ''' <summary>
    ''' Omitted fields become empty strings, so every property returns a string that is not Nothing.
    ''' </summary>
    Public Sub New(Optional ByVal projectName As String = Nothing,
                   Optional ByVal objectName As String = Nothing,
                   Optional ByVal stage As String = Nothing,
                   Optional ByVal developedBy As String = Nothing,
                   Optional ByVal checkedBy As String = Nothing,
                   Optional ByVal normControl As String = Nothing,
                   Optional ByVal approvedBy As String = Nothing,
                   Optional ByVal dateText As String = Nothing,
                   Optional ByVal inventoryNumber As String = Nothing)
        ' Fields are validated in parameter order, so the first failing field is the one named in
        ' the exception's ParamName.
        Dim normalized = {
            Normalize(projectName, NameOf(projectName)),
            Normalize(objectName, NameOf(objectName)),
            Normalize(stage, NameOf(stage)),
            Normalize(developedBy, NameOf(developedBy)),
            Normalize(checkedBy, NameOf(checkedBy)),
            Normalize(normControl, NameOf(normControl)),
            Normalize(approvedBy, NameOf(approvedBy)),
            Normalize(dateText, NameOf(dateText)),
            Normalize(inventoryNumber, NameOf(inventoryNumber))
        }

        ' Lengths are summed after Nothing has become empty. Eight 256-character fields total
        ' exactly 2048 and pass; one more character in the ninth field makes 2049, and the
        ' constructor throws.
        If normalized.Sum(Function(value) value.Length) > MaximumTotalLength Then
            Throw New ArgumentException("Суммарная длина полей основной надписи превышает 2048 символов.")
        End If

        _ProjectName = normalized(0)
        _ObjectName = normalized(1)
        _Stage = normalized(2)
        _DevelopedBy = normalized(3)
        _CheckedBy = normalized(4)
        _NormControl = normalized(5)
        _ApprovedBy = normalized(6)
        _DateText = normalized(7)
        _InventoryNumber = normalized(8)
    End Sub

    Public ReadOnly Property ProjectName As String
        Get
            Return _ProjectName
        End Get
    End Property

    Public ReadOnly Property ObjectName As String
        Get
            Return _ObjectName
        End Get
    End Property

    Public ReadOnly Property Stage As String
        Get
            Return _Stage
        End Get
    End Property

    Public ReadOnly Property DevelopedBy As String
        Get
            Return _DevelopedBy
        End Get
    End Property

    Public ReadOnly Property CheckedBy As String
        Get
            Return _CheckedBy
        End Get
    End Property

    Public ReadOnly Property NormControl As String
        Get
            Return _NormControl
        End Get
    End Property

    Public ReadOnly Property ApprovedBy As String
        Get
            Return _ApprovedBy
        End Get
    End Property

    Public ReadOnly Property DateText As String
        Get
            Return _DateText
        End Get
    End Property

    Public ReadOnly Property InventoryNumber As String
        Get
            Return _InventoryNumber
        End Get
    End Property

    ''' <summary>
    ''' Builds a new all-empty instance on every read rather than returning a shared one.
    ''' </summary>
    Public Shared ReadOnly Property Empty As SheetTitleMetadata
        Get
            Return New SheetTitleMetadata()
        End Get
    End Property

    ''' <summary>
    ''' Compares with the VB = operator. Normalize turns Nothing into an empty string, so metadata
    ''' built with an omitted field equals metadata built with that field set to empty.
    ''' </summary>
    Public Function SemanticallyEquals(other As SheetTitleMetadata) As Boolean
        Return other IsNot Nothing AndAlso
            ProjectName = other.ProjectName AndAlso
            ObjectName = other.ObjectName AndAlso
            Stage = other.Stage AndAlso
            DevelopedBy = other.DevelopedBy AndAlso
            CheckedBy = other.CheckedBy AndAlso
            NormControl = other.NormControl AndAlso
            ApprovedBy = other.ApprovedBy AndAlso
            DateText = other.DateText AndAlso
            InventoryNumber = other.InventoryNumber
    End Function

    ''' <summary>
    ''' A valid value is returned unchanged: no trimming and no case change, so whitespace is kept
    ''' and takes part in comparisons. Each char must pass XmlConvert.IsXmlChar, which rejects, for
    ''' example, U+0000 and the other C0 control characters except tab, line feed and carriage
    ''' return.
    ''' </summary>
    Private Shared Function Normalize(value As String, parameterName As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        If value.Length > MaximumFieldLength Then
            Throw New ArgumentException("Поле основной надписи превышает 256 символов.", parameterName)
        End If

        For Each character In value
            If Not XmlConvert.IsXmlChar(character) Then
                Throw New ArgumentException("Поле основной надписи содержит недопустимый для XML символ.", parameterName)
            End If
        Next

        Return value
    End Function
End Class

Public NotInheritable Class SheetRenderSpec
    Private _PageFormat As SheetPageFormat
    Private _TitleProfile As SheetTitleProfile
    Private _SheetNumber As Integer
    Private _TotalSheets As Integer
    Private _TitleMetadata As SheetTitleMetadata

    Public Sub New(pageFormat As SheetPageFormat,
                   titleProfile As SheetTitleProfile,
                   sheetNumber As Integer,
                   totalSheets As Integer,
                   Optional titleMetadata As SheetTitleMetadata = Nothing)
        If pageFormat Is Nothing Then Throw New ArgumentNullException(NameOf(pageFormat))
        ' Enum.IsDefined rejects integers cast to SheetTitleProfile that are not named members.
        If Not [Enum].IsDefined(GetType(SheetTitleProfile), titleProfile) Then Throw New ArgumentOutOfRangeException(NameOf(titleProfile))
        ' A set holds at most 50 sheets, the same limit WorkingDrawingBookDefinition puts on
        ' pages. Sheet numbers start at 1: with totalSheets = 3, numbers 1, 2 and 3 pass, while 0
        ' or 4 throws.
        If totalSheets < 1 OrElse totalSheets > 50 Then Throw New ArgumentOutOfRangeException(NameOf(totalSheets))
        If sheetNumber < 1 OrElse sheetNumber > totalSheets Then Throw New ArgumentOutOfRangeException(NameOf(sheetNumber))
        ' Runs after the cheaper argument checks; by this point pageFormat is known to be
        ' non-Nothing, and ValidateProfileFormat reads it without checking.
        ValidateProfileFormat(pageFormat, titleProfile)

        _PageFormat = pageFormat
        _TitleProfile = titleProfile
        _SheetNumber = sheetNumber
        _TotalSheets = totalSheets
        ' Missing metadata falls back to an empty instance, so TitleMetadata is never Nothing and
        ' SemanticallyEquals can call into it without a null check.
        _TitleMetadata = If(titleMetadata, SheetTitleMetadata.Empty)
    End Sub

    Public ReadOnly Property PageFormat As SheetPageFormat
        Get
            Return _PageFormat
        End Get
    End Property

    Public ReadOnly Property TitleProfile As SheetTitleProfile
        Get
            Return _TitleProfile
        End Get
    End Property

    Public ReadOnly Property SheetNumber As Integer
        Get
            Return _SheetNumber
        End Get
    End Property

    Public ReadOnly Property TotalSheets As Integer
        Get
            Return _TotalSheets
        End Get
    End Property

    Public ReadOnly Property TitleMetadata As SheetTitleMetadata
        Get
            Return _TitleMetadata
        End Get
    End Property

    ''' <summary>
    ''' The other spec's TitleMetadata is also never Nothing, because its constructor applies the
    ''' same fallback.
    ''' </summary>
    Public Function SemanticallyEquals(other As SheetRenderSpec) As Boolean
        Return other IsNot Nothing AndAlso
            PageFormat.SemanticallyEquals(other.PageFormat) AndAlso
            TitleProfile = other.TitleProfile AndAlso
            SheetNumber = other.SheetNumber AndAlso
            TotalSheets = other.TotalSheets AndAlso
            TitleMetadata.SemanticallyEquals(other.TitleMetadata)
    End Function

    ''' <summary>
    ''' Shared with WorkingDrawingPageDefinition so that both types reject the same combination: the
    ''' Eskd profile with a format whose IsPhysicalA4Landscape is True. This method lets every other
    ''' profile use landscape A4.
    ''' </summary>
    Friend Shared Sub ValidateProfileFormat(pageFormat As SheetPageFormat, titleProfile As SheetTitleProfile)
        If titleProfile = SheetTitleProfile.Eskd AndAlso pageFormat.IsPhysicalA4Landscape Then
            Throw New ArgumentException("Графический лист ЕСКД формата A4 допускается только в книжной ориентации.")
        End If
    End Sub
End Class

''' <summary>
''' The instance keeps only what its constructor validated; to change a page, build a new one
''' through the With* methods.
''' </summary>
Public NotInheritable Class WorkingDrawingPageDefinition
    Private _Id As String
    Private _Name As String
    Private _Settings As ProjectionDrawingSettings
    Private _PageFormat As SheetPageFormat
    Private _TitleProfile As SheetTitleProfile
    Private _TitleMetadata As SheetTitleMetadata
    Private _Annotations As ProjectionAnnotationDocument

    Public Sub New(id As String,
                   name As String,
                   settings As ProjectionDrawingSettings,
                   pageFormat As SheetPageFormat,
                   titleProfile As SheetTitleProfile,
                   Optional titleMetadata As SheetTitleMetadata = Nothing)
        Me.New(id, name, settings, pageFormat, titleProfile, titleMetadata, ProjectionAnnotationDocument.Empty)
    End Sub

    Public Sub New(id As String,
                   name As String,
                   settings As ProjectionDrawingSettings,
                   pageFormat As SheetPageFormat,
                   titleProfile As SheetTitleProfile,
                   titleMetadata As SheetTitleMetadata,
                   annotations As ProjectionAnnotationDocument)

        ' Id and Name are checked first, so when several arguments are bad, the error reported is
        ' about id, then name, then the null checks below.
        _Id = RequiredText(id, 128, NameOf(id))
        _Name = RequiredText(name, 256, NameOf(name))
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If pageFormat Is Nothing Then Throw New ArgumentNullException(NameOf(pageFormat))
        If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))
        If Not [Enum].IsDefined(GetType(SheetTitleProfile), titleProfile) Then Throw New ArgumentOutOfRangeException(NameOf(titleProfile))
        SheetRenderSpec.ValidateProfileFormat(pageFormat, titleProfile)
        ' Annotations must belong to the same structure scope as the settings; MatchesScope
        ' decides what counts as the same scope.
        If Not annotations.MatchesScope(settings.Scope) Then
            Throw New ArgumentException("Аннотации относятся к другому сооружению.", NameOf(annotations))
        End If
        ' Runs last because it dereferences settings and annotations, which the checks above have
        ' already ensured are non-Nothing.
        ValidateAnnotationViews(settings, annotations, NameOf(annotations))

        _Settings = settings
        _PageFormat = pageFormat
        _TitleProfile = titleProfile
        _TitleMetadata = If(titleMetadata, SheetTitleMetadata.Empty)
        _Annotations = annotations
    End Sub

    Public ReadOnly Property Id As String
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Settings As ProjectionDrawingSettings
        Get
            Return _Settings
        End Get
    End Property

    Public ReadOnly Property PageFormat As SheetPageFormat
        Get
            Return _PageFormat
        End Get
    End Property

    Public ReadOnly Property TitleProfile As SheetTitleProfile
        Get
            Return _TitleProfile
        End Get
    End Property

    Public ReadOnly Property TitleMetadata As SheetTitleMetadata
        Get
            Return _TitleMetadata
        End Get
    End Property

    Public ReadOnly Property Annotations As ProjectionAnnotationDocument
        Get
            Return _Annotations
        End Get
    End Property

    ''' <summary>
    ''' Goes through the full constructor. New settings whose scope or views no longer fit the
    ''' existing annotations make this throw rather than produce an inconsistent page.
    ''' </summary>
    Public Function WithSettings(settings As ProjectionDrawingSettings) As WorkingDrawingPageDefinition
        Return New WorkingDrawingPageDefinition(Id, Name, settings, PageFormat, TitleProfile, TitleMetadata, Annotations)
    End Function

    ''' <summary>
    ''' Keeps the Id, settings and annotations. A Nothing titleMetadata resets the page to empty
    ''' metadata through the constructor's fallback.
    ''' </summary>
    Public Function WithPresentation(name As String,
                                     pageFormat As SheetPageFormat,
                                     titleProfile As SheetTitleProfile,
                                     titleMetadata As SheetTitleMetadata) As WorkingDrawingPageDefinition
        Return New WorkingDrawingPageDefinition(
            Id,
            name,
            Settings,
            pageFormat,
            titleProfile,
            titleMetadata,
            Annotations)
    End Function

    Public Function WithAnnotations(annotations As ProjectionAnnotationDocument) As WorkingDrawingPageDefinition
        Return New WorkingDrawingPageDefinition(Id, Name, Settings, PageFormat, TitleProfile, TitleMetadata, annotations)
    End Function

    ''' <summary>
    ''' Compares the Id as well as the content, so two pages with identical content but different
    ''' Ids are not equal.
    ''' </summary>
    Public Function SemanticallyEquals(other As WorkingDrawingPageDefinition) As Boolean
        Return other IsNot Nothing AndAlso
            Id = other.Id AndAlso
            Name = other.Name AndAlso
            Settings.SemanticallyEquals(other.Settings) AndAlso
            PageFormat.SemanticallyEquals(other.PageFormat) AndAlso
            TitleProfile = other.TitleProfile AndAlso
            TitleMetadata.SemanticallyEquals(other.TitleMetadata) AndAlso
            Annotations.SemanticallyEquals(other.Annotations)
    End Function

    ''' <summary>
    ''' Checks every annotation kind against the page's views. ToDictionary throws ArgumentException
    ''' when two views share a ViewId under ordinal comparison, so duplicate view ids are rejected
    ''' here as well.
    ''' </summary>
    Private Shared Sub ValidateAnnotationViews(settings As ProjectionDrawingSettings,
                                                annotations As ProjectionAnnotationDocument,
                                                parameterName As String)
        Dim viewsById = settings.Views.ToDictionary(Function(item) item.ViewId, StringComparer.Ordinal)

        For Each intent In annotations.Dimensions
            ValidateAnnotationView(viewsById, intent.ViewId, intent.View, parameterName)
        Next

        For Each intent In annotations.Leaders
            ValidateAnnotationView(viewsById, intent.ViewId, intent.View, parameterName)
        Next

        For Each intent In annotations.LevelMarks
            ValidateAnnotationView(viewsById, intent.ViewId, intent.View, parameterName)
        Next

        For Each group In annotations.DimensionGroups
            ValidateAnnotationView(viewsById, group.ViewId, group.View, parameterName)
        Next
    End Sub

    Private Shared Sub ValidateAnnotationView(viewsById As IDictionary(Of String, ProjectionViewSettings),
                                              viewId As String,
                                              view As ProjectionKind,
                                              parameterName As String)
        Dim sameView As ProjectionViewSettings = Nothing
        ' An annotation passes only if its ViewId names a view on the page and that view has the
        ' same ProjectionKind. For example, a dimension with ViewId "top" and View Front fails
        ' when the page's "top" view is a Top projection.
        If Not viewsById.TryGetValue(viewId, sameView) OrElse sameView.View <> view Then
            Throw New ArgumentException("Аннотация ссылается на неизвестный или несовместимый вид.", parameterName)
        End If
    End Sub

    ''' <summary>
    ''' Rejects Nothing, empty and whitespace-only text. Other text is returned untrimmed, so a
    ''' leading space stays in the stored Id or Name.
    ''' </summary>
    Private Shared Function RequiredText(value As String, maximumLength As Integer, parameterName As String) As String
        If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("Значение обязательно.", parameterName)
        If value.Length > maximumLength Then Throw New ArgumentException("Значение слишком длинное.", parameterName)
        For Each character In value
            If Not XmlConvert.IsXmlChar(character) Then Throw New ArgumentException("Значение содержит недопустимый XML-символ.", parameterName)
        Next
        Return value
    End Function
End Class

Public NotInheritable Class WorkingDrawingBookDefinition
    ''' <summary>
    ''' Wraps the list copied in the constructor, so later changes to the caller's sequence do not
    ''' affect Pages.
    ''' </summary>
    Private ReadOnly pagesValue As System.Collections.ObjectModel.ReadOnlyCollection(Of WorkingDrawingPageDefinition)

    Public Sub New(pages As IEnumerable(Of WorkingDrawingPageDefinition))
        If pages Is Nothing Then Throw New ArgumentNullException(NameOf(pages))
        ' The sequence is materialized once, so it is enumerated a single time and every check
        ' below sees the same pages.
        Dim list = pages.ToList()
        If list.Count < 1 OrElse list.Count > 50 Then Throw New ArgumentException("Комплект должен содержать от 1 до 50 листов.", NameOf(pages))
        ' Nothing pages are rejected before the Id check, which would otherwise dereference a
        ' Nothing page.
        If list.Any(Function(page) page Is Nothing) Then Throw New ArgumentException("Комплект содержит пустой лист.", NameOf(pages))
        Dim ids = New HashSet(Of String)(StringComparer.Ordinal)
        ' Add returns False at the first repeated Id, and Any stops there. Comparison is ordinal,
        ' so "A" and "a" count as different ids.
        If list.Any(Function(page) Not ids.Add(page.Id)) Then
            Throw New ArgumentException("Идентификаторы листов должны быть уникальны.", NameOf(pages))
        End If
        pagesValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of WorkingDrawingPageDefinition)(list)
    End Sub

    Public ReadOnly Property Pages As IReadOnlyList(Of WorkingDrawingPageDefinition)
        Get
            Return pagesValue
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the same pages in a different order are not equal.
    ''' </summary>
    Public Function SemanticallyEquals(other As WorkingDrawingBookDefinition) As Boolean
        If other Is Nothing OrElse Pages.Count <> other.Pages.Count Then Return False
        For i = 0 To Pages.Count - 1
            If Not Pages(i).SemanticallyEquals(other.Pages(i)) Then Return False
        Next
        Return True
    End Function
End Class
End Namespace
