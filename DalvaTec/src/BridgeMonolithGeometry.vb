' Builds, carries over, imports and checks the settings for monolithic joints between adjacent
' bridge beams, with one settings entry per gap between two neighbouring beams of a span.
' GetIntervals turns the beams dictionary (span key, then row key, then element) into the current
' list of gaps. CreateDefault, Reconcile and CreateFromLegacy each build their settings list in
' that order. Every path except the early return in CreateFromLegacy ends with Validate against
' the same beams, so a returned object matches that list one-to-one. Problems are thrown as
' exceptions with Russian messages rather than returned.
Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Topomatic.Dwg.Entities

''' <summary>
''' Holds only shared members; the private constructor below means it is never instantiated.
''' </summary>
Public NotInheritable Class BridgeMonolithGeometry
    ''' <summary>
    ''' Tolerance for comparing doubles: values at or below it count as zero, and upper limits are
    ''' loosened by it, so 0.2500005 passes a 0.25 limit while 0.2500011 fails.
    ''' </summary>
    Friend Const Tolerance As Double = 0.000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every gap gets type 1 on with automatic thickness. Start and end are on only where the
    ''' layout has automatic geometry. Validate can still throw here, for example when either beam
    ''' has CustomGeometry, because type 1 is always enabled.
    ''' </summary>
    Public Shared Function CreateDefault(beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))) As BridgeMonolithParameters
        Dim result As New BridgeMonolithParameters()

        For Each interval In GetIntervals(beams)
            result.Intervals.Add(CreateDefaultInterval(interval))
        Next

        Validate(result, beams)
        Return result
    End Function

    ''' <summary>
    ''' A null input falls back to defaults. Otherwise settings are matched to the current layout by
    ''' Id. Stored gaps that are no longer in the layout are dropped, and layout gaps with no stored
    ''' entry are added fully disabled, not with defaults.
    ''' </summary>
    Public Shared Function Reconcile(parameters As BridgeMonolithParameters,
                                     beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))) As BridgeMonolithParameters
        If parameters Is Nothing Then
            Return CreateDefault(beams)
        End If

        ' Null entries and blank Ids are skipped. With duplicate Ids the first occurrence wins,
        ' because GroupBy keeps source order.
        Dim existing = parameters.Intervals.
            Where(Function(item) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Id)).
            GroupBy(Function(item) item.Id, StringComparer.Ordinal).
            ToDictionary(Function(group) group.Key, Function(group) group.First(), StringComparer.Ordinal)

        Dim result As New BridgeMonolithParameters()
        For Each interval In GetIntervals(beams)
            Dim existingInterval As BridgeMonolithIntervalParameters = Nothing
            If existing.TryGetValue(interval.Id, existingInterval) Then
                ' CloneInterval takes the Id, span and row numbers from the current layout, so
                ' only the user's choices are carried over.
                result.Intervals.Add(CloneInterval(existingInterval, interval))
            Else
                result.Intervals.Add(CreateDisabledInterval(interval))
            End If
        Next

        Validate(result, beams)
        Return result
    End Function

    ''' <summary>
    ''' Starts with every gap disabled, then turns on type 1 for each gap named by a legacy
    ''' element's JSON. Start and end settings are never imported.
    ''' </summary>
    Public Shared Function CreateFromLegacy(beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                            objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As BridgeMonolithParameters
        Dim result As New BridgeMonolithParameters()

        For Each interval In GetIntervals(beams)
            result.Intervals.Add(CreateDisabledInterval(interval))
        Next

        ' This early return skips Validate, so the result is not checked for custom geometry or
        ' anything else.
        If objects Is Nothing OrElse Not objects.ContainsKey(StructureElement.typeObject.axisSiteMonolitBeams) Then
            Return result
        End If

        ' The layout is read a second time only to look up beam geometry by Id. ToDictionary
        ' throws if two gaps share an Id, which happens when two beams in a span have the same
        ' numberRow.
        Dim intervalLayouts = GetIntervals(beams)
        Dim layoutById = intervalLayouts.ToDictionary(Function(item) item.Id, StringComparer.Ordinal)
        Dim importedIds As New HashSet(Of String)(StringComparer.Ordinal)
        ' A one-based position of the element in the legacy list. It names the element in error
        ' messages when it has no IdElement.
        Dim legacyOrder = 0

        For Each element In objects(StructureElement.typeObject.axisSiteMonolitBeams)
            legacyOrder += 1
            Try
                If element Is Nothing Then
                    Throw New InvalidDataException("Элемент отсутствует.")
                End If

                If String.IsNullOrWhiteSpace(element.KeyParameter) Then
                    Throw New InvalidDataException("JSON параметров отсутствует.")
                End If

                ' Malformed JSON throws here and is wrapped by the Catch below like every other
                ' failure.
                Dim json = JObject.Parse(element.KeyParameter)
                Dim spanNumber = RequiredInteger(json, "numberProlet")
                Dim leftRow = RequiredInteger(json, "numberLeftBeam")
                Dim rightRow = RequiredInteger(json, "numberRightBeam")
                Dim intervalId = CreateIntervalId(spanNumber, leftRow, rightRow)
                ' Legacy gaps that do not exist in the current layout are skipped silently rather
                ' than treated as errors.
                Dim interval = result.Intervals.FirstOrDefault(Function(item) String.Equals(item.Id, intervalId, StringComparison.Ordinal))

                If interval Is Nothing Then
                    Continue For
                End If

                ' A second legacy element for the same gap is an error, not an overwrite.
                If Not importedIds.Add(intervalId) Then
                    Throw New InvalidDataException("Промежуток " & intervalId & " записан более одного раза.")
                End If

                interval.Type1Enabled = True

                ' Property lookup ignores case, but the value must be a real JSON boolean; a
                ' string such as "true" is rejected.
                Dim fullToken = json.GetValue("FullMonolit", StringComparison.OrdinalIgnoreCase)
                If fullToken Is Nothing OrElse fullToken.Type <> JTokenType.Boolean Then
                    Throw New InvalidDataException("Поле FullMonolit отсутствует или имеет неверный тип.")
                End If
                interval.Type1FollowBeamEnds = fullToken.Value(Of Boolean)()

                Dim thicknessToken = json.GetValue("thickness", StringComparison.OrdinalIgnoreCase)
                If thicknessToken Is Nothing Then
                    Throw New InvalidDataException("Поле thickness отсутствует.")
                End If
                Dim thickness = thicknessToken.Value(Of Double)()
                Dim layout = layoutById(intervalId)
                ' The automatic thickness is the mean of the two beams' heightTopPlate, rounded to
                ' three decimals. For example, 0.18 and 0.20 give 0.19.
                Dim automaticThickness = Math.Round((layout.LeftBeam.heightTopPlate + layout.RightBeam.heightTopPlate) / 2.0, 3)

                ' The order of checks matters. A value equal to the automatic thickness within
                ' Tolerance becomes automatic with a stored thickness of 0, even if it exceeds
                ' MaximumThickness. Any other positive value is kept as a manual thickness only if
                ' it is within the maximum.
                If Not IsFinite(thickness) OrElse thickness <= Tolerance Then
                    Throw New InvalidDataException("Толщина должна быть положительным конечным числом.")
                ElseIf Math.Abs(thickness - automaticThickness) <= Tolerance Then
                    interval.Type1AutomaticThickness = True
                    interval.Type1Thickness = 0
                ElseIf thickness <= layout.MaximumThickness + Tolerance Then
                    interval.Type1AutomaticThickness = False
                    interval.Type1Thickness = thickness
                Else
                    Throw New InvalidDataException(
                        "Толщина " & thickness.ToString("0.###", CultureInfo.InvariantCulture) &
                        " м превышает допустимую толщину верхней плиты " &
                        layout.MaximumThickness.ToString("0.###", CultureInfo.InvariantCulture) & " м.")
                End If
            Catch ex As Exception
                ' Every failure, including JSON parsing and missing keys, is rethrown as
                ' InvalidDataException. The message names the element by IdElement or by its
                ' position, and the original exception is kept as the inner exception.
                Dim identity = If(element Is Nothing OrElse String.IsNullOrWhiteSpace(element.IdElement), "№" & legacyOrder.ToString(), element.IdElement)
                Throw New InvalidDataException("Не удалось перенести параметры существующего участка омоноличивания " & identity & ": " & ex.Message, ex)
            End Try
        Next

        Validate(result, beams)
        Return result
    End Function

    ''' <summary>
    ''' The token must have JSON integer type, so 3.0 or "3" is rejected even though it could
    ''' convert.
    ''' </summary>
    Private Shared Function RequiredInteger(json As JObject, propertyName As String) As Integer
        Dim token = json.GetValue(propertyName, StringComparison.OrdinalIgnoreCase)
        If token Is Nothing OrElse token.Type <> JTokenType.Integer Then
            Throw New InvalidDataException("Поле " & propertyName & " отсутствует или имеет неверный тип.")
        End If
        Return token.Value(Of Integer)()
    End Function

    ''' <summary>
    ''' Checks, in order: non-null input, Version equal to 1, and a non-null list. Then, for each
    ''' entry: a unique non-blank Id that matches a current gap with the same span and row numbers,
    ''' thickness and length limits, and no enabled option on a beam with CustomGeometry. Finally it
    ''' checks that every layout gap is covered.
    ''' </summary>
    Public Shared Sub Validate(parameters As BridgeMonolithParameters,
                               beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)))
        If parameters Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameters))
        End If
        If parameters.Version <> 1 Then
            Throw New InvalidDataException("Неподдерживаемая версия параметров омоноличивания.")
        End If
        If parameters.Intervals Is Nothing Then
            Throw New InvalidDataException("Список промежутков омоноличивания отсутствует.")
        End If

        Dim layoutById = GetIntervals(beams).ToDictionary(Function(item) item.Id, StringComparer.Ordinal)
        Dim seenIds As New HashSet(Of String)(StringComparer.Ordinal)

        For Each interval In parameters.Intervals
            ' HashSet.Add returns False for an Id already seen, which is how duplicates are
            ' caught.
            If interval Is Nothing OrElse String.IsNullOrWhiteSpace(interval.Id) OrElse Not seenIds.Add(interval.Id) Then
                Throw New InvalidDataException("Промежутки омоноличивания должны иметь непустые уникальные идентификаторы.")
            End If

            Dim layout As BridgeMonolithIntervalGeometry = Nothing
            If Not layoutById.TryGetValue(interval.Id, layout) OrElse
               interval.SpanNumber <> layout.SpanNumber OrElse
               interval.LeftRowNumber <> layout.LeftRowNumber OrElse
               interval.RightRowNumber <> layout.RightRowNumber Then
                Throw New InvalidDataException("Параметры омоноличивания не соответствуют текущей раскладке балок: " & interval.Id)
            End If

            ValidateThickness(interval.Type1Enabled,
                              interval.Type1AutomaticThickness,
                              interval.Type1Thickness,
                              layout.MaximumThickness,
                              "тип 1",
                              layout)

            ValidateEnd(interval.StartEnabled,
                        interval.StartAutomaticLength,
                        interval.StartLength,
                        interval.StartAutomaticThickness,
                        interval.StartThickness,
                        layout.HasAutomaticStartGeometry,
                        layout.MaximumStartLength,
                        layout.MaximumThickness,
                        "начало",
                        layout)

            ValidateEnd(interval.EndEnabled,
                        interval.EndAutomaticLength,
                        interval.EndLength,
                        interval.EndAutomaticThickness,
                        interval.EndThickness,
                        layout.HasAutomaticEndGeometry,
                        layout.MaximumEndLength,
                        layout.MaximumThickness,
                        "конец",
                        layout)

            ' Custom geometry on either beam blocks every option. When a start or end option is
            ' on, its more specific message is thrown first.
            If (interval.Type1Enabled OrElse interval.StartEnabled OrElse interval.EndEnabled) AndAlso
               (layout.LeftBeam.CustomGeometry IsNot Nothing OrElse layout.RightBeam.CustomGeometry IsNot Nothing) Then
                If interval.StartEnabled OrElse interval.EndEnabled Then
                    Throw New InvalidOperationException(
                        "Для пользовательского сечения нельзя определить отсутствие верхней плиты на концевом участке " &
                        "(пролёт " & layout.SpanNumber.ToString() &
                        ", ряды " & layout.LeftRowNumber.ToString() & "–" & layout.RightRowNumber.ToString() &
                        "). Отключите тип 2 для этого промежутка.")
                End If

                Throw New InvalidOperationException(
                        "Для пользовательского сечения не заданы границы верхней плиты, необходимые для омоноличивания типа 1.")
            End If
        Next

        ' Each accepted entry matched a distinct layout Id, so equal counts mean no layout gap is
        ' missing.
        If seenIds.Count <> layoutById.Count Then
            Throw New InvalidDataException("Параметры омоноличивания содержат не все промежутки текущей раскладки балок.")
        End If
    End Sub

    ''' <summary>
    ''' Spans are taken in key order. Within a span, only entries with an element, a DWGEntity and a
    ''' non-null getBeamI() are kept, ordered by key, and each neighbouring pair forms one gap. For
    ''' example, valid keys 1, 2 and 4 give gaps (1,2) and (2,4).
    ''' </summary>
    Friend Shared Function GetIntervals(beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))) As List(Of BridgeMonolithIntervalGeometry)
        If beams Is Nothing OrElse beams.Count = 0 Then
            Throw New InvalidOperationException("Балки сооружения не найдены.")
        End If

        Dim result As New List(Of BridgeMonolithIntervalGeometry)

        For Each spanEntry In beams.OrderBy(Function(pair) pair.Key)
            Dim validProfiles = spanEntry.Value.
                Where(Function(pair) pair.Value IsNot Nothing AndAlso pair.Value.DWGEntity IsNot Nothing AndAlso pair.Value.getBeamI() IsNot Nothing).
                OrderBy(Function(pair) pair.Key).
                ToList()

            ' Spans with fewer than two valid beams are skipped. An error is raised only if no
            ' span produces a gap.
            If validProfiles.Count < 2 Then
                Continue For
            End If

            For index = 0 To validProfiles.Count - 2
                Dim leftLine = TryCast(validProfiles(index).Value.DWGEntity, DwgLine)
                Dim rightLine = TryCast(validProfiles(index + 1).Value.DWGEntity, DwgLine)
                ' Beam axes must be DwgLine entities; any other entity type is treated as damaged
                ' data.
                If leftLine Is Nothing OrElse rightLine Is Nothing Then
                    Throw New InvalidDataException("Ось балки пролёта " & spanEntry.Key.ToString() & " повреждена.")
                End If

                Dim leftBeam = validProfiles(index).Value.getBeamI()
                Dim rightBeam = validProfiles(index + 1).Value.getBeamI()
                ' The positional indexes and count refer to the filtered list, while the Id uses
                ' the beams' numberRow values. These can differ when some entries are filtered
                ' out.
                result.Add(New BridgeMonolithIntervalGeometry(
                    CreateIntervalId(spanEntry.Key, leftBeam.numberRow, rightBeam.numberRow),
                    spanEntry.Key,
                    index,
                    index + 1,
                    validProfiles.Count,
                    validProfiles(index).Value,
                    validProfiles(index + 1).Value,
                    leftBeam,
                    rightBeam,
                    leftLine,
                    rightLine))
            Next
        Next

        If result.Count = 0 Then
            Throw New InvalidOperationException("Для омоноличивания требуется не менее двух балок в пролёте.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Produces Ids such as "span:2:rows:3:4" for span 2 and rows 3 and 4. The invariant culture
    ''' keeps Ids the same on every locale, and all Id comparisons here are ordinal.
    ''' </summary>
    Public Shared Function CreateIntervalId(spanNumber As Integer, leftRowNumber As Integer, rightRowNumber As Integer) As String
        Return "span:" & spanNumber.ToString(CultureInfo.InvariantCulture) &
               ":rows:" & leftRowNumber.ToString(CultureInfo.InvariantCulture) & ":" &
               rightRowNumber.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Start and end are on only where the layout reports automatic geometry, so the defaults pass
    ''' the automatic-length check in ValidateEnd. Lengths and thicknesses stay 0, which is allowed
    ''' because every automatic flag is set.
    ''' </summary>
    Private Shared Function CreateDefaultInterval(layout As BridgeMonolithIntervalGeometry) As BridgeMonolithIntervalParameters
        Return New BridgeMonolithIntervalParameters() With {
            .Id = layout.Id,
            .SpanNumber = layout.SpanNumber,
            .LeftRowNumber = layout.LeftRowNumber,
            .RightRowNumber = layout.RightRowNumber,
            .Type1Enabled = True,
            .Type1FollowBeamEnds = True,
            .Type1AutomaticThickness = True,
            .StartEnabled = layout.HasAutomaticStartGeometry,
            .StartAutomaticLength = True,
            .StartAutomaticThickness = True,
            .EndEnabled = layout.HasAutomaticEndGeometry,
            .EndAutomaticLength = True,
            .EndAutomaticThickness = True
        }
    End Function

    ''' <summary>
    ''' Keeps all the automatic flags from the default, so re-enabling an option later starts from
    ''' automatic values.
    ''' </summary>
    Private Shared Function CreateDisabledInterval(layout As BridgeMonolithIntervalGeometry) As BridgeMonolithIntervalParameters
        Dim result = CreateDefaultInterval(layout)
        result.Type1Enabled = False
        result.StartEnabled = False
        result.EndEnabled = False
        Return result
    End Function

    ''' <summary>
    ''' Copies every user setting from the source, including manual values hidden behind automatic
    ''' flags, but takes identity from the layout.
    ''' </summary>
    Private Shared Function CloneInterval(source As BridgeMonolithIntervalParameters, layout As BridgeMonolithIntervalGeometry) As BridgeMonolithIntervalParameters
        Return New BridgeMonolithIntervalParameters() With {
            .Id = layout.Id,
            .SpanNumber = layout.SpanNumber,
            .LeftRowNumber = layout.LeftRowNumber,
            .RightRowNumber = layout.RightRowNumber,
            .Type1Enabled = source.Type1Enabled,
            .Type1FollowBeamEnds = source.Type1FollowBeamEnds,
            .Type1AutomaticThickness = source.Type1AutomaticThickness,
            .Type1Thickness = source.Type1Thickness,
            .StartEnabled = source.StartEnabled,
            .StartAutomaticLength = source.StartAutomaticLength,
            .StartLength = source.StartLength,
            .StartAutomaticThickness = source.StartAutomaticThickness,
            .StartThickness = source.StartThickness,
            .EndEnabled = source.EndEnabled,
            .EndAutomaticLength = source.EndAutomaticLength,
            .EndLength = source.EndLength,
            .EndAutomaticThickness = source.EndAutomaticThickness,
            .EndThickness = source.EndThickness
        }
    End Function

    ''' <summary>
    ''' Does nothing when the option is off. An automatic length needs a part of the beam without a
    ''' top plate. A manual length must be finite and within (Tolerance, maximumLength + Tolerance];
    ''' with a maximum of 1.5, 1.5000005 passes and 1.6 fails. Thickness is then checked as always
    ''' enabled.
    ''' </summary>
    Private Shared Sub ValidateEnd(enabled As Boolean,
                                   automaticLength As Boolean,
                                   length As Double,
                                   automaticThickness As Boolean,
                                   thickness As Double,
                                   hasAutomaticGeometry As Boolean,
                                   maximumLength As Double,
                                   maximumThickness As Double,
                                   caption As String,
                                   layout As BridgeMonolithIntervalGeometry)
        If Not enabled Then
            Return
        End If

        If automaticLength Then
            If Not hasAutomaticGeometry Then
                Throw New InvalidOperationException("На " & caption & " балки нет участка без верхней плиты: пролёт " &
                                                    layout.SpanNumber.ToString() & ".")
            End If
        ElseIf Not IsFinite(length) OrElse length <= Tolerance OrElse length > maximumLength + Tolerance Then
            Throw New InvalidOperationException(
                "Длина омоноличивания типа 2 (" & caption & ") должна быть больше нуля и не превышать " & maximumLength.ToString("0.###") &
                " м: пролёт " & layout.SpanNumber.ToString() & ", ряды " &
                layout.LeftRowNumber.ToString() & "–" & layout.RightRowNumber.ToString() & ".")
        End If

        ValidateThickness(True, automaticThickness, thickness, maximumThickness, "тип 2, " & caption, layout)
    End Sub

    ''' <summary>
    ''' Automatic or disabled options skip the check, so their stored thickness, often 0, is never
    ''' examined.
    ''' </summary>
    Private Shared Sub ValidateThickness(enabled As Boolean,
                                         automatic As Boolean,
                                         thickness As Double,
                                         maximum As Double,
                                         caption As String,
                                         layout As BridgeMonolithIntervalGeometry)
        If Not enabled OrElse automatic Then
            Return
        End If

        ' IsFinite is needed because NaN fails every comparison and would otherwise slip past both
        ' bounds.
        If Not IsFinite(thickness) OrElse thickness <= Tolerance OrElse thickness > maximum + Tolerance Then
            Throw New InvalidOperationException(
                "Толщина (" & caption & ") должна быть больше нуля и не превышать толщину верхней плиты " & maximum.ToString("0.###") &
                " м: пролёт " & layout.SpanNumber.ToString() & ", ряды " &
                layout.LeftRowNumber.ToString() & "–" & layout.RightRowNumber.ToString() & ".")
        End If
    End Sub

    ''' <summary>
    ''' Rejects NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
