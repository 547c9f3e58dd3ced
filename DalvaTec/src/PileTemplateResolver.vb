' Chooses the construction document used to build piles. A missing or Legacy layout keeps the
' original document. An active V1 layout maps the two known template file names to their
' axis-contract counterparts and loads those from the template directory when required. Whatever
' document results is accepted only if its contract tag reports version 1, which
' AxisContractVersion reads from a throwaway element.
Imports System.Globalization
Imports System.IO
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Constructions

Friend NotInheritable Class PileTemplateResolver
    Private Const PrismaticTemplate As String = "Prismatic_pile.tlc"
    Private Const CircleTemplate As String = "Circle_pile.tlc"
    Private Const PrismaticAxisTemplate As String = "Prismatic_pile_axis_v1.tlc"
    Private Const CircleAxisTemplate As String = "Circle_pile_axis_v1.tlc"
    Private Const AxisContractTag As String = "mirobex_pile_axis_contract_version"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Compares the file name only, ignoring case and any directory part, and treats null as empty.
    ''' </summary>
    Friend Shared Function IsTechnicalTemplate(ByVal fileName As String) As Boolean
        Dim name As String = Path.GetFileName(If(fileName, String.Empty))
        Return String.Equals(name, PrismaticAxisTemplate, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(name, CircleAxisTemplate, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Shared Function IsActiveV1(ByVal layout As PileLayoutDefinition) As Boolean
        Return layout IsNot Nothing AndAlso
               layout.Version = 1 AndAlso
               (layout.Mode = PileLayoutMode.ByIntervals OrElse layout.Mode = PileLayoutMode.UnderRacks)
    End Function

    ''' <summary>
    ''' Returns 0 for a null document, no properties or an absent tag. It returns -1 when the tag
    ''' value is not an integer, and otherwise returns the parsed number. A new element with empty
    ''' ImProperties is built only to read the template's property list.
    ''' </summary>
    Friend Shared Function AxisContractVersion(ByVal document As ConstructionDocument) As Integer
        If document Is Nothing Then Return 0

        Dim element = New ConstructedModel3dElement(document, New ImProperties())
        Dim properties = element.GetProperties()
        If properties Is Nothing Then Return 0

        For index As Integer = 0 To properties.Count - 1
            Dim item = properties(index)
            If String.Equals(item.Tag, AxisContractTag, StringComparison.Ordinal) Then
                Dim version As Integer
                If Integer.TryParse(
                    Convert.ToString(item.Value, CultureInfo.InvariantCulture),
                    NumberStyles.Integer,
                    CultureInfo.InvariantCulture,
                    version) Then
                    Return version
                End If
                Return -1
            End If
        Next

        Return 0
    End Function

    Friend Shared Function Resolve(ByVal layout As PileLayoutDefinition,
                                   ByVal selectedName As String,
                                   ByVal templateDirectory As String,
                                   ByVal original As ConstructionDocument) As ConstructionDocument
        ' A missing or Legacy layout returns the original with no contract check.
        If layout Is Nothing OrElse layout.Mode = PileLayoutMode.Legacy Then Return original
        If Not IsActiveV1(layout) Then Throw New InvalidOperationException("Версия или режим схемы свай не поддерживается.")

        ' Only the file name is matched, so a selected path's directory is ignored.
        Dim selected As String = Path.GetFileName(If(selectedName, String.Empty))
        Dim technicalName As String = Nothing
        If String.Equals(selected, PrismaticTemplate, StringComparison.OrdinalIgnoreCase) Then
            technicalName = PrismaticAxisTemplate
        ElseIf String.Equals(selected, CircleTemplate, StringComparison.OrdinalIgnoreCase) Then
            technicalName = CircleAxisTemplate
        End If

        Dim document As ConstructionDocument = original
        ' The technical template is loaded whenever a directory is given. Without a directory, the
        ' original must already report version 1, or the next check throws. Unrecognised names
        ' keep the original document.
        If technicalName IsNot Nothing AndAlso
           (Not String.IsNullOrWhiteSpace(templateDirectory) OrElse AxisContractVersion(original) <> 1) Then
            If String.IsNullOrWhiteSpace(templateDirectory) Then
                Throw New InvalidOperationException("Не задан каталог шаблонов свай с контрактом оси V1.")
            End If
            Dim technicalPath As String = Path.Combine(templateDirectory, technicalName)
            If Not File.Exists(technicalPath) Then
                Throw New InvalidOperationException("Не найден шаблон сваи с контрактом оси V1: " & technicalName)
            End If

            ' The technical template is loaded into a fresh document, leaving the original
            ' untouched.
            document = New ConstructionDocument()
            document.LoadFromFile(technicalPath)
        End If

        ' This check applies to whichever document was chosen, loaded or original.
        Dim actualVersion As Integer = AxisContractVersion(document)
        If actualVersion <> 1 Then
            Throw New InvalidOperationException(If(actualVersion = 0,
                "Выбранный шаблон сваи не поддерживает контракт оси V1.",
                "Версия контракта оси выбранного шаблона сваи не поддерживается."))
        End If

        Return document
    End Function
End Class
