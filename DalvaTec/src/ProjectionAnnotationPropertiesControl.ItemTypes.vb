' Nested helper types for a projection annotation properties control. Small immutable wrappers
' pair a value with a caption that ToString returns, so list and combo boxes show the caption
' while the code reads the value. Context objects carry fixed inputs through group mutation,
' dimension drag and repick operations. ExactNumericUpDown is seeded from the model by
' LoadCommitted; typing or the spin buttons then switch it to an edited state and raise
' AuthoredInputChanged. CaptureExactValue returns either the untouched model double or the user's
' value, and CaptureSnapshot with RestoreSnapshot rolls the whole input state back as one unit.
Imports System.Globalization
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    ''' <summary>
    ''' Selectable projection view carrying its kind, enabled flag, section mode and full and
    ''' compact captions; the list shows Caption.
    ''' </summary>
    Private NotInheritable Class ViewChoice
        Friend Sub New(viewId As String, value As ProjectionKind,
                       enabled As Boolean, sectionMode As ProjectionSectionMode,
                       caption As String, compactCaption As String)
            Me.ViewId = viewId
            Me.Value = value
            Me.Enabled = enabled
            Me.SectionMode = sectionMode
            Me.Caption = caption
            Me.CompactCaption = compactCaption
        End Sub

        Friend ReadOnly Property ViewId As String
        Friend ReadOnly Property Value As ProjectionKind
        Friend ReadOnly Property Enabled As Boolean
        Friend ReadOnly Property SectionMode As ProjectionSectionMode
        Friend ReadOnly Property Caption As String
        Friend ReadOnly Property CompactCaption As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function

        ''' <summary>
        ''' Two choices are equal when their ViewIds match ordinally, even if their Value kinds
        ''' differ. A boxed ProjectionKind is also accepted and matches when its numeric value
        ''' equals Value, so every choice sharing that kind equals it regardless of ViewId.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other = TryCast(obj, ViewChoice)
            If other IsNot Nothing Then
                Return String.Equals(ViewId, other.ViewId, StringComparison.Ordinal)
            End If
            ' The exact type test means a boxed Integer with the same number does not match; only
            ' a boxed ProjectionKind does.
            Return obj IsNot Nothing AndAlso
                   obj.GetType() Is GetType(ProjectionKind) AndAlso
                   CInt(Value) = CInt(obj)
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Hashes by ViewId, matching the choice-to-choice equality above.
            Return If(ViewId Is Nothing, 0, StringComparer.Ordinal.GetHashCode(ViewId))
        End Function
    End Class

    ''' <summary>List box that can refresh the displayed texts of its items.</summary>
    Private NotInheritable Class GroupOrderListBox
        Inherits ListBox

        ''' <summary>Refreshes the displayed item texts.</summary>
        Friend Sub RefreshFormattedItems()
            ' RefreshItems is protected on ListBox; this wrapper exposes it so the box re-reads
            ' each item's ToString text.
            RefreshItems()
        End Sub
    End Class

    ''' <summary>Holds one dimension element assigned to a dimension group.</summary>
    Private NotInheritable Class GroupDimensionItem
        ''' <summary>
        ''' Values are stored as given with no validation, so any string argument may be Nothing.
        ''' </summary>
        Friend Sub New(dimensionKey As String, viewId As String,
                       view As ProjectionKind,
                       orientation As ProjectionDimensionOrientation,
                       isAvailable As Boolean,
                       ownerGroupId As String, caption As String)
            Me.DimensionKey = dimensionKey
            Me.ViewId = viewId
            Me.View = view
            Me.Orientation = orientation
            Me.IsAvailable = isAvailable
            Me.OwnerGroupId = ownerGroupId
            Me.Caption = caption
        End Sub

        ''' <summary>Gets the measured dimension key.</summary>
        Friend ReadOnly Property DimensionKey As String

        ''' <summary>Gets the owning projection view id.</summary>
        Friend ReadOnly Property ViewId As String

        ''' <summary>Gets the owning projection view enumeration.</summary>
        Friend ReadOnly Property View As ProjectionKind

        ''' <summary>Gets the measured dimension orientation.</summary>
        Friend ReadOnly Property Orientation As ProjectionDimensionOrientation

        ''' <summary>Gets whether the dimension can currently be added to this group.</summary>
        Friend ReadOnly Property IsAvailable As Boolean

        ''' <summary>Gets the group currently receiving this dimension in the local editing set.</summary>
        Friend ReadOnly Property OwnerGroupId As String

        ''' <summary>Gets the readable dimension caption.</summary>
        Friend ReadOnly Property Caption As String

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>Maps group mode enumerations to localized editor captions.</summary>
    Private NotInheritable Class GroupModeItem
        Friend Sub New(value As ProjectionDimensionGroupMode, caption As String)
            Me.Value = value
            Me.Caption = caption
        End Sub
        Friend ReadOnly Property Value As ProjectionDimensionGroupMode
        Friend ReadOnly Property Caption As String
        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>Maps group direction enumerations to localized editor captions.</summary>
    Private NotInheritable Class GroupDirectionItem
        ''' <summary>
        ''' Value is a plain Integer rather than an enumeration, so the code reading it decides what
        ''' each number means.
        ''' </summary>
        Friend Sub New(value As Integer, caption As String)
            Me.Value = value
            Me.Caption = caption
        End Sub
        Friend ReadOnly Property Value As Integer
        Friend ReadOnly Property Caption As String
        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>
    ''' TargetGroupId and Ungrouping are fixed at creation; Handled is the only writable member,
    ''' letting whoever processes the mutation mark it as done.
    ''' </summary>
    Private NotInheritable Class DimensionGroupMutationContext
        Friend Sub New(targetGroupId As String, ungrouping As Boolean)
            Me.TargetGroupId = targetGroupId
            Me.Ungrouping = ungrouping
        End Sub
        Friend ReadOnly Property TargetGroupId As String
        Friend ReadOnly Property Ungrouping As Boolean
        Friend Property Handled As Boolean
    End Class

    ''' <summary>
    ''' Pairs the dragged dimension's key with the build result expected for the drag; both are
    ''' read-only once created.
    ''' </summary>
    Private NotInheritable Class DimensionDragContext
        Friend Sub New(dimensionKey As String,
                       expectedResult As ProjectionSheetBuildResult)
            Me.DimensionKey = dimensionKey
            Me.ExpectedResult = expectedResult
        End Sub
        Friend ReadOnly Property DimensionKey As String
        Friend ReadOnly Property ExpectedResult As ProjectionSheetBuildResult
    End Class

    Private NotInheritable Class ExistingRepickContext
        Friend Sub New(annotationId As String, kind As ExistingRepickKind,
                       dimensionTerminal As ProjectionDimensionTerminal?,
                       inputSnapshot As EditorInputSnapshot)
            ' An empty or Nothing id is rejected up front, so every repick context names an
            ' annotation.
            If String.IsNullOrEmpty(annotationId) Then
                Throw New ArgumentException("Идентификатор аннотации не задан.", NameOf(annotationId))
            End If
            ' The snapshot is required; DimensionTerminal, by contrast, is nullable and may be
            ' left empty.
            If inputSnapshot Is Nothing Then Throw New ArgumentNullException(NameOf(inputSnapshot))
            Me.AnnotationId = annotationId
            Me.Kind = kind
            Me.DimensionTerminal = dimensionTerminal
            Me.InputSnapshot = inputSnapshot
        End Sub
        Friend ReadOnly Property AnnotationId As String
        Friend ReadOnly Property Kind As ExistingRepickKind
        Friend ReadOnly Property DimensionTerminal As ProjectionDimensionTerminal?
        Friend ReadOnly Property InputSnapshot As EditorInputSnapshot
    End Class

    ''' <summary>Числовое поле, которое отличает явный ввод пользователя от значения, загруженного из модели.</summary>
    Private NotInheritable Class ExactNumericUpDown
        Inherits NumericUpDown

        Friend Event AuthoredInputChanged As EventHandler

        ''' <summary>
        ''' False until the first LoadCommitted or RestoreSnapshot; until then no text or value
        ''' change is recorded as user input.
        ''' </summary>
        Private trackingInitialized As Boolean
        ''' <summary>
        ''' Above zero while the control writes its own Value or text; the event overrides ignore
        ''' changes made at that time. It is a counter, so nested guarded calls stay suppressed
        ''' until the outermost one finishes.
        ''' </summary>
        Private nestedUpdateDepth As Integer
        ''' <summary>
        ''' True only while the base class parses text the user typed, so the OnValueChanged raised
        ''' by that parse does not overwrite the pending text.
        ''' </summary>
        Private parsingUserEdit As Boolean
        ''' <summary>
        ''' Unrounded model value returned by CaptureExactValue while the user has not edited the
        ''' field.
        ''' </summary>
        Private rawValue As Double
        Private stableValue As Decimal
        Private explicitlyEdited As Boolean
        ''' <summary>
        ''' Typed text not yet validated; CaptureExactValue gives it priority over every other
        ''' state.
        ''' </summary>
        Private hasPendingText As Boolean
        Private pendingText As String

        ''' <summary>Устанавливает точное подтверждённое значение.</summary>
        ''' <param name="rawDouble">Неизменённое значение модели.</param>
        ''' <param name="displayDecimal">Отображаемое значение с заданной точностью.</param>
        Friend Sub LoadCommitted(rawDouble As Double, displayDecimal As Decimal)
            ' The depth guard keeps the Value assignment and text regeneration below from counting
            ' as user edits. Example: model 12.3456789 shown with two decimals as 12.35;
            ' CaptureExactValue returns 12.3456789 until the user changes the field. A
            ' displayDecimal outside Minimum..Maximum makes the Value setter throw before any
            ' field is updated.
            nestedUpdateDepth += 1
            Try
                UserEdit = False
                Value = displayDecimal
                UpdateEditText()
                rawValue = rawDouble
                stableValue = displayDecimal
                explicitlyEdited = False
                hasPendingText = False
                pendingText = Nothing
                trackingInitialized = True
            Finally
                nestedUpdateDepth -= 1
            End Try
        End Sub

        ''' <summary>Фиксирует явное действие пользователя или правку по месту элемента.</summary>
        ''' <param name="value">Явное значение, сформированное интерфейсом.</param>
        Friend Sub SetEditedValue(value As Decimal)
            ' Marks the value as explicit while leaving rawValue and trackingInitialized
            ' untouched, so CaptureExactValue afterwards returns this decimal converted to Double.
            nestedUpdateDepth += 1
            Try
                UserEdit = False
                Me.Value = value
                UpdateEditText()
                stableValue = value
                explicitlyEdited = True
                hasPendingText = False
                pendingText = Nothing
            Finally
                nestedUpdateDepth -= 1
            End Try
        End Sub

        ''' <summary>Возвращает явное точное значение или отклоняет невалидный текст пользователя.</summary>
        ''' <param name="caption">Название поля для ошибки.</param>
        ''' <returns>Точное значение поля.</returns>
        Friend Function CaptureExactValue(caption As String) As Double
            ' Priority order: pending typed text, then an explicitly edited value, then the raw
            ' model double.
            If hasPendingText Then
                Dim pendingDecimal As Decimal
                ' Parsed with the current culture and NumberStyles.Number. Example: with Minimum 0
                ' and Maximum 100, pending text "150" fails the range check, the text is put back
                ' and the exception reads the caption followed by the 0 to 100 range.
                If Not Decimal.TryParse(pendingText, NumberStyles.Number, CultureInfo.CurrentCulture,
                                        pendingDecimal) OrElse
                   pendingDecimal < Minimum OrElse pendingDecimal > Maximum Then
                    RestoreRejectedPendingText()
                    Throw New InvalidOperationException(
                        caption & ": введите число от " & Minimum.ToString(CultureInfo.CurrentCulture) &
                        " до " & Maximum.ToString(CultureInfo.CurrentCulture) & ".")
                End If
                ' The accepted text is not stored into stableValue, so each call parses the
                ' pending text again until a button or value change clears it.
                Return CDbl(pendingDecimal)
            End If
            Return If(explicitlyEdited, CDbl(stableValue), rawValue)
        End Function

        ''' <summary>Создаёт транзакционный снимок поля ввода.</summary>
        Friend Function CaptureSnapshot() As ExactNumericSnapshot
            ' Captures every tracking field together with the current Text and UserEdit, so
            ' RestoreSnapshot can reinstate the whole state.
            Return New ExactNumericSnapshot(rawValue, stableValue, explicitlyEdited,
                                            hasPendingText, pendingText, Text, UserEdit)
        End Function

        ''' <summary>Атомарно восстанавливает состояние после ошибки намерения.</summary>
        ''' <param name="snapshot">Ранее созданный снимок ввода.</param>
        Friend Sub RestoreSnapshot(snapshot As ExactNumericSnapshot)
            If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
            ' Everything below runs under the depth guard, so restoring the text is not recorded
            ' as new input.
            nestedUpdateDepth += 1
            Try
                UserEdit = False
                Value = snapshot.StableValue
                UpdateEditText()
                ' Pending text is written straight into the inner text box, and UserEdit is set to
                ' True so the control treats it as unparsed typing again.
                If snapshot.HasPendingText Then
                    EditControl().Text = snapshot.PendingText
                    UserEdit = True
                Else
                    UserEdit = snapshot.UserEdit
                End If
                rawValue = snapshot.RawValue
                stableValue = snapshot.StableValue
                explicitlyEdited = snapshot.ExplicitlyEdited
                hasPendingText = snapshot.HasPendingText
                pendingText = snapshot.PendingText
                trackingInitialized = True
            Finally
                nestedUpdateDepth -= 1
            End Try
        End Sub

        Protected Overrides Sub OnTextBoxTextChanged(source As Object, e As EventArgs)
            Dim wasAccepted = False
            ' A text change counts only after tracking has started, outside this control's own
            ' updates, and while the base class is not rewriting the text itself (ChangingText).
            If trackingInitialized AndAlso nestedUpdateDepth = 0 AndAlso Not ChangingText Then
                Dim edit = TryCast(source, TextBox)
                ' The source is normally the inner text box; otherwise the control's own Text is
                ' used.
                pendingText = If(edit Is Nothing, Text, edit.Text)
                hasPendingText = True
                explicitlyEdited = True
                wasAccepted = True
            End If
            MyBase.OnTextBoxTextChanged(source, e)
            ' The event is raised after base processing, so listeners see the control's updated
            ' state.
            If wasAccepted Then RaiseEvent AuthoredInputChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnValueChanged(e As EventArgs)
            Dim wasAccepted = False
            ' A value change counts as authored only when it does not come from a guarded load,
            ' from parsing typed text, or from a state where UserEdit is still set.
            If trackingInitialized AndAlso nestedUpdateDepth = 0 AndAlso
               Not parsingUserEdit AndAlso Not UserEdit Then
                stableValue = Value
                explicitlyEdited = True
                hasPendingText = False
                pendingText = Nothing
                wasAccepted = True
            End If
            MyBase.OnValueChanged(e)
            If wasAccepted Then RaiseEvent AuthoredInputChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub ValidateEditText()
            Dim previousParserState = parsingUserEdit
            ' Parsing is flagged only when it is triggered by user typing after tracking has
            ' started. The previous flag is restored in Finally, so an exception or nested call
            ' does not leave it set.
            parsingUserEdit = trackingInitialized AndAlso nestedUpdateDepth = 0 AndAlso UserEdit
            Try
                MyBase.ValidateEditText()
            Finally
                parsingUserEdit = previousParserState
            End Try
        End Sub

        Public Overrides Sub UpButton()
            MyBase.UpButton()
            ' The stepped value is recorded whether or not OnValueChanged accepted it, and it
            ' replaces any pending text.
            FinalizeButtonValue()
        End Sub

        Public Overrides Sub DownButton()
            MyBase.DownButton()
            FinalizeButtonValue()
        End Sub

        Private Sub FinalizeButtonValue()
            If trackingInitialized AndAlso nestedUpdateDepth = 0 Then
                stableValue = Value
                explicitlyEdited = True
                hasPendingText = False
                pendingText = Nothing
                RaiseEvent AuthoredInputChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Private Sub RestoreRejectedPendingText()
            ' Under the depth guard, the rejected text is put back so the user sees what was
            ' refused, with UserEdit marking it as unparsed. Focusing and selecting all then lets
            ' the user retype it directly.
            nestedUpdateDepth += 1
            Try
                EditControl().Text = pendingText
                UserEdit = True
            Finally
                nestedUpdateDepth -= 1
            End Try
            Dim edit = EditControl()
            If edit.CanFocus Then edit.Focus()
            edit.SelectAll()
        End Sub

        Private Function EditControl() As TextBox
            ' The control must contain a child TextBox; First throws InvalidOperationException
            ' when none is found.
            Return Controls.OfType(Of TextBox)().First()
        End Function
    End Class

    ''' <summary>Пара идентификатора и подписи для списка аннотаций.</summary>
    Private NotInheritable Class AnnotationItem
        ''' <summary>
        ''' Pairs an annotation id with the caption shown in the annotation list.
        ''' </summary>
        Friend Sub New(id As String, caption As String)
            Me.Id = id
            Me.Caption = caption
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property Caption As String
        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    ''' <summary>Текущее значение pick-комбо, признак выбора и признак ссылки.</summary>
    Private NotInheritable Class PickComboValue
        ''' <summary>
        ''' Bundles the pick combo's current value with a flag saying whether a selection existed
        ''' and another saying whether the value is a reference.
        ''' </summary>
        Friend Sub New(hadSelection As Boolean, value As Object, isReference As Boolean)
            Me.HadSelection = hadSelection
            Me.Value = value
            Me.IsReference = isReference
        End Sub

        Friend ReadOnly Property HadSelection As Boolean
        Friend ReadOnly Property Value As Object
        Friend ReadOnly Property IsReference As Boolean
    End Class

    ''' <summary>Элемент выпадающего списка со ссылкой и уникальной подписью.</summary>
    Private NotInheritable Class ReferenceItem
        ''' <summary>
        ''' Carries a source element reference with the caption displayed for it in the drop-down
        ''' list.
        ''' </summary>
        Friend Sub New(reference As SourceElementReference, caption As String)
            Me.Reference = reference
            Me.Caption = caption
        End Sub

        Friend ReadOnly Property Reference As SourceElementReference
        Friend ReadOnly Property Caption As String
        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class
End Class
