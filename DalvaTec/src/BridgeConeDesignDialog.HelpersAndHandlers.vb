' Holds the dialog's nested helpers and small handlers, plus shared parsing, formatting and layout
' functions. A NumericUpDown subclass keeps the exact double a caller supplied, or the text the
' user typed, rather than only the decimal value the control rounds for display. Small
' state-holding classes provide methods that serve as delegates: sizers, matchers and preview
' builders. The preview builders take the owner's parameters, clear every cone's stairs and insert
' one candidate, then run Owner.context.PreviewBuilder and pick out the matching result. The parse
' helpers turn control text into finite doubles and throw InvalidOperationException with the given
' caption when they cannot.
Imports System.Globalization
Imports System.Numerics
Imports Newtonsoft.Json

Partial Public NotInheritable Class BridgeConeDesignDialog
    Inherits Form

    ''' <summary>
    ''' Because DisplayRectangle returns the whole ClientRectangle, FitTabPages gives every page the
    ''' full client area of a control of this type, including the area where the tab strip is
    ''' normally reserved.
    ''' </summary>
    Private NotInheritable Class SectionTabControl
        Inherits TabControl

        Public Overrides ReadOnly Property DisplayRectangle As Rectangle
            Get
                Return ClientRectangle
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The value can come from three sources: a value set in code through SetUneditedValue, a Value
    ''' change that did not come from typing (kept as exactEditedValue), or raw typed text
    ''' (userTextValue). TryGetExactValue covers the first two; otherwise callers re-parse
    ''' InputText, so typed precision beyond DecimalPlaces is not lost.
    ''' </summary>
    Private NotInheritable Class NasadkaNumericUpDown
        Inherits NumericUpDown

        ''' <summary>
        ''' Caches the inner editor that RequireEditor finds. While it is Nothing, each call
        ''' searches the child controls again.
        ''' </summary>
        Private editorValue As TextBox
        ''' <summary>
        ''' Becomes True once typing or a Value change moves away from the value given to
        ''' SetUneditedValue.
        ''' </summary>
        Private inputEditedValue As Boolean
        Private uneditedValueValue As Double
        ''' <summary>
        ''' Only meaningful when True, which OnValueChanged sets for non-typed changes. Typing
        ''' clears it again.
        ''' </summary>
        Private exactEditedValueAvailable As Boolean
        Private exactEditedValue As Double
        ''' <summary>
        ''' True while the editor holds user-typed text. It makes UpdateEditText leave that text
        ''' alone instead of reformatting it from Value.
        ''' </summary>
        Private userTextValue As Boolean
        ''' <summary>
        ''' Raised while ValidateEditText writes Value and the typed text back, so
        ''' OnTextBoxTextChanged and OnValueChanged do not treat those writes as new user input.
        ''' </summary>
        Private synchronizingUserText As Boolean

        ''' <summary>
        ''' Reads and writes the inner editor directly. If no editor is found, the getter falls back
        ''' to the base Text and the setter does nothing.
        ''' </summary>
        Public Overrides Property Text As String
            Get
                Dim editor As TextBox = RequireEditor()
                If editor IsNot Nothing Then
                    Return editor.Text
                End If

                Return MyBase.Text
            End Get
            Set(value As String)
                Dim editor As TextBox = RequireEditor()
                If editor IsNot Nothing Then
                    editor.Text = value
                End If
            End Set
        End Property

        Friend ReadOnly Property InputText As String
            Get
                Dim editor As TextBox = RequireEditor()
                If editor IsNot Nothing Then
                    Return editor.Text
                End If

                Return MyBase.Text
            End Get
        End Property

        Friend ReadOnly Property InputEdited As Boolean
            Get
                Return inputEditedValue
            End Get
        End Property

        Friend ReadOnly Property UneditedValue As Double
            Get
                Return uneditedValueValue
            End Get
        End Property

        ''' <summary>
        ''' Example: after SetUneditedValue(1.23456) with DecimalPlaces = 3, the box shows 1.235 but
        ''' this returns 1.23456. After the user types, it returns False until a non-typed Value
        ''' change stores a new exact value.
        ''' </summary>
        Friend Function TryGetExactValue(ByRef value As Double) As Boolean
            If Not inputEditedValue Then
                value = uneditedValueValue
                Return True
            End If

            If exactEditedValueAvailable Then
                value = exactEditedValue
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Resets every edit flag, then reformats the editor from the current Value. SetValue calls
        ''' this after assigning Value, because that assignment raises OnValueChanged, which would
        ''' otherwise leave the control marked as edited.
        ''' </summary>
        Friend Sub SetUneditedValue(ByVal value As Double)
            RequireEditor()
            uneditedValueValue = value
            inputEditedValue = False
            exactEditedValueAvailable = False
            userTextValue = False
            UserEdit = False
            MyBase.UpdateEditText()
        End Sub

        ''' <summary>
        ''' Finds the first TextBox among the child controls, which for a NumericUpDown is its edit
        ''' box, and caches it. Returns Nothing if there is none.
        ''' </summary>
        Private Function RequireEditor() As TextBox
            If editorValue Is Nothing Then
                For Each control As Control In Controls
                    editorValue = TryCast(control, TextBox)
                    If editorValue IsNot Nothing Then
                        Exit For
                    End If
                Next
            End If

            Return editorValue
        End Function

        ''' <summary>
        ''' Decides whether the change came from input before calling the base method, since the
        ''' base handler may clear ChangingText. Writes made by the base class itself or during
        ''' synchronization are not counted as edits.
        ''' </summary>
        Protected Overrides Sub OnTextBoxTextChanged(ByVal source As Object, ByVal e As EventArgs)
            Dim changeFromInput As Boolean = Not ChangingText AndAlso Not synchronizingUserText
            MyBase.OnTextBoxTextChanged(source, e)
            If changeFromInput Then
                inputEditedValue = True
                exactEditedValueAvailable = False
                userTextValue = True
            End If
        End Sub

        ''' <summary>
        ''' Replaces the base parse. Trimmed text is parsed with TryParseNasadkaText, converted to
        ''' Decimal (an overflow makes it invalid) and checked against Minimum and Maximum. If the
        ''' text is invalid, Value stays as it was, and because userTextValue remains True the typed
        ''' text stays in the editor.
        ''' </summary>
        Protected Overrides Sub ValidateEditText()
            ' Without typed text there is nothing to parse. Clearing UserEdit stops the base class
            ' from asking again.
            If Not userTextValue Then
                UserEdit = False
                Return
            End If

            Dim textValue As String = InputText
            Dim parsedValue As Double
            Dim decimalValue As Decimal
            Dim valid As Boolean = TryParseNasadkaText(textValue.Trim(), parsedValue)
            If valid Then
                Try
                    decimalValue = New Decimal(parsedValue)
                Catch exception As OverflowException
                    valid = False
                End Try
            End If

            If valid Then
                valid = decimalValue >= Minimum AndAlso decimalValue <= Maximum
            End If

            UserEdit = False
            If valid Then
                ' Assigning Value makes the base class reformat the editor to the rounded display.
                ' The typed text is then written back under ChangingText, so "1.23456" stays
                ' visible with 3 decimals. Finally clears both guards even if the Value setter
                ' throws.
                synchronizingUserText = True
                Try
                    Value = decimalValue
                    ChangingText = True
                    Dim editor As TextBox = RequireEditor()
                    If editor IsNot Nothing Then
                        editor.Text = textValue
                    End If
                    ChangingText = False
                Finally
                    synchronizingUserText = False
                    ChangingText = False
                End Try
                ' The control stays in typed-text mode with no exact value, so ParseNasadkaNumber
                ' re-reads the full-precision text instead of the decimal Value.
                inputEditedValue = True
                exactEditedValueAvailable = False
                userTextValue = True
            End If
        End Sub

        ''' <summary>
        ''' Reformatting is suppressed while typed text should remain. During synchronization the
        ''' base runs anyway, and ValidateEditText then overwrites the result with the typed text.
        ''' </summary>
        Protected Overrides Sub UpdateEditText()
            If userTextValue AndAlso Not synchronizingUserText Then
                Return
            End If

            MyBase.UpdateEditText()
        End Sub

        ''' <summary>
        ''' Catches Value changes that did not come from typing or synchronization, such as spinner
        ''' buttons or assignments in code. It records their double value as exact and leaves
        ''' typed-text mode, so the display is reformatted from Value.
        ''' </summary>
        Protected Overrides Sub OnValueChanged(ByVal e As EventArgs)
            MyBase.OnValueChanged(e)
            If Not synchronizingUserText AndAlso Not UserEdit Then
                exactEditedValue = Convert.ToDouble(Value)
                inputEditedValue = True
                exactEditedValueAvailable = True
                userTextValue = False
            End If
        End Sub

    End Class

    ''' <summary>
    ''' A container of delegate slots for tier rows, stair parameters, stair and flight geometry
    ''' results, structure choices and cone parameters. The fields are Shared, so any delegate
    ''' stored in them is common to every dialog in the process. Instance is a single shared object.
    ''' </summary>
    <Serializable>
    Friend NotInheritable Class LambdaCache
        Public Shared ReadOnly Instance As LambdaCache = New LambdaCache()

        Public Shared TierRowFunc1 As Func(Of BridgeConeStandardTierEditorRow, BridgeConeStandardTierEditorRow)

        Public Shared TierRowFunc2 As Func(Of BridgeConeStandardTierEditorRow, BridgeConeStandardTierEditorRow)

        Public Shared TierRowFunc3 As Func(Of BridgeConeStandardTierEditorRow, BridgeConeStandardTierEditorRow)

        Public Shared TierRowFunc4 As Func(Of BridgeConeStandardTierEditorRow, BridgeConeStandardTierEditorRow)

        Public Shared StairFunc As Func(Of BridgeConeStairDesignParameters, BridgeConeStairDesignParameters)

        Public Shared IdPredicate As Func(Of String, Boolean)

        Public Shared TierRowPredicate As Func(Of BridgeConeStandardTierEditorRow, Boolean)

        Public Shared StairResultValue1 As Func(Of BridgeConeStairGeometryResult, Double)

        Public Shared StructureChoicePredicate As Func(Of BridgeDeckStructureChoice, Boolean)

        Public Shared ConePredicate1 As Func(Of BridgeConeEndDesignParameters, Boolean)

        Public Shared StairResultValue2 As Func(Of BridgeConeStairGeometryResult, Double)

        Public Shared ConePredicate2 As Func(Of BridgeConeEndDesignParameters, Boolean)

        Public Shared StairResultValue3 As Func(Of BridgeConeStairGeometryResult, Double)

        Public Shared FlightKey1 As Func(Of BridgeConeStairFlightGeometry, Integer)

        Public Shared StairResultKey1 As Func(Of BridgeConeStairGeometryResult, Integer)

        Public Shared FlightKey2 As Func(Of BridgeConeStairFlightGeometry, Integer)

        Public Shared StairResultKey2 As Func(Of BridgeConeStairGeometryResult, Integer)

        Public Shared StairResultValue4 As Func(Of BridgeConeStairGeometryResult, Double)

        Public Shared FlightKey3 As Func(Of BridgeConeStairFlightGeometry, Integer)

        Public Shared FlightKey4 As Func(Of BridgeConeStairFlightGeometry, Integer)

        Public Sub New()
        End Sub

    End Class

    Friend NotInheritable Class CaptionColumnSizer
        Public TargetLayout As TableLayoutPanel

        ''' <summary>
        ''' Copies only TargetLayout from another sizer. A Nothing argument leaves TargetLayout
        ''' unset.
        ''' </summary>
        Public Sub New(ByVal other As CaptionColumnSizer)
            If other IsNot Nothing Then
                TargetLayout = other.TargetLayout
            End If
        End Sub

        Friend Sub OnLayoutResize(ByVal sender As Object, ByVal e As EventArgs)
            UpdateCaptionWidth()
        End Sub

        Friend Sub UpdateCaptionWidth()
            ' Sets the caption column to 32% of the layout's width, clamped to 150–220. For
            ' example, a width of 500 gives 160, 400 gives 128 which is raised to 150, and 1000
            ' gives 320 which is capped at 220. The layout must already have a first ColumnStyle.
            TargetLayout.ColumnStyles(0).Width = Math.Max(150.0F, Math.Min(220.0F, CSng(TargetLayout.ClientSize.Width * 0.32)))
        End Sub

    End Class

    ''' <summary>
    ''' Grows the content panel inside a scrolling host. Row 1 absorbs any spare height, and the
    ''' buttons panel is placed by hand under the first two rows.
    ''' </summary>
    Friend NotInheritable Class ScrollableContentLayout
        Public Host As Panel
        Public Content As TableLayoutPanel
        Public UpperTable As TableLayoutPanel
        Public LowerTable As TableLayoutPanel
        Public FillPanel As Panel
        Public ButtonsPanel As FlowLayoutPanel
        Public Relayout As Action

        Public Sub New()
        End Sub

        Friend Sub ApplyLayout()
            Dim availableWidth As Integer = Math.Max(1, Host.ClientSize.Width - Content.Padding.Horizontal)
            ' Measures the upper and lower tables at the available width and adds the padding, a
            ' fixed 42 and the fill panel's minimum height. Example: padding 20 + upper 300 + 42 +
            ' lower 200 + minimum 40 gives 602.
            Dim requiredHeight As Integer = Content.Padding.Vertical + UpperTable.GetPreferredSize(New Size(availableWidth, 0)).Height + 42 + LowerTable.GetPreferredSize(New Size(availableWidth, 0)).Height + FillPanel.MinimumSize.Height
            ' Continuing the example: a host 800 high makes the content 800 and row 1 240 (40 +
            ' 198), with no scrolling. A host 500 high keeps the content at 602 and scrolls over
            ' that range.
            Dim contentHeight As Integer = Math.Max(requiredHeight, Host.ClientSize.Height)
            Content.RowStyles(1).Height = FillPanel.MinimumSize.Height + Math.Max(0, contentHeight - requiredHeight)
            Content.Height = contentHeight
            Host.AutoScrollMinSize = New Size(0, requiredHeight)
            ' Layout is forced first so that GetRowHeights returns the heights just set. The
            ' buttons are then positioned absolutely, below rows 0 and 1, and brought to the front
            ' so the content does not cover them.
            Content.PerformLayout()
            Dim rowHeights As Integer() = Content.GetRowHeights()
            ButtonsPanel.Location = New Point(Content.Padding.Left, Content.Top + Content.Padding.Top + rowHeights(0) + rowHeights(1))
            ButtonsPanel.BringToFront()
        End Sub

        Friend Sub OnHostChanged(ByVal sender As Object, ByVal e As EventArgs)
            InvokeRelayout()
        End Sub

        ''' <summary>
        ''' Relayout must be assigned before host events arrive, because it is invoked without a
        ''' check.
        ''' </summary>
        Friend Sub InvokeRelayout()
            Relayout.Invoke()
        End Sub

    End Class

    Friend NotInheritable Class CalculationCaptionSizer
        Public TargetLayout As TableLayoutPanel
        Public ButtonsPanel As FlowLayoutPanel
        Public Owner As BridgeConeDesignDialog

        Public Sub New()
        End Sub

        Friend Sub OnLayoutResize(ByVal sender As Object, ByVal e As EventArgs)
            UpdateSizes()
        End Sub

        ''' <summary>
        ''' Caps the caption width at the layout's inner width minus the caption's own horizontal
        ''' margin. A height of 0 leaves the height free, so the auto-sized label wraps. Example:
        ''' width 600 with padding 20 gives 580, and a margin of 6 gives 574.
        ''' </summary>
        Friend Sub UpdateSizes()
            Dim availableWidth As Integer = Math.Max(1, TargetLayout.ClientSize.Width - TargetLayout.Padding.Horizontal)
            Owner.standardCalculationCaption.MaximumSize = New Size(Math.Max(1, availableWidth - Owner.standardCalculationCaption.Margin.Horizontal), 0)
            ButtonsPanel.MaximumSize = New Size(availableWidth, 0)
        End Sub

    End Class

    Friend NotInheritable Class StairPreviewBuilder
        Public ConeIndex As Integer
        Public Owner As BridgeConeDesignDialog

        ''' <summary>
        ''' Copies only ConeIndex. Owner must be assigned separately before Build is called.
        ''' </summary>
        Public Sub New(ByVal other As StairPreviewBuilder)
            If other IsNot Nothing Then
                ConeIndex = other.ConeIndex
            End If
        End Sub

        ''' <summary>
        ''' Builds on the object returned by Clone of the owner's working parameters. Only the cone
        ''' at ConeIndex stays enabled, every stair list is emptied, and the candidate becomes the
        ''' single stair of the chosen cone. Anything other than exactly one result with exactly one
        ''' stair geometry throws.
        ''' </summary>
        Friend Function Build(ByVal candidate As BridgeConeStairDesignParameters) As BridgeConeStairGeometryResult
            Dim preview As BridgeConeDesignParameters = BridgeConeDesignParameters.Clone(Owner.working)
            For index = 0 To preview.Cones.Count - 1
                preview.Cones(index).Enabled = index = ConeIndex
                preview.Cones(index).Stairs.Clear()
            Next

            preview.Cones(ConeIndex).Stairs.Add(candidate)
            Dim results As List(Of BridgeConeDesignGeometryResult) = Owner.context.PreviewBuilder.Invoke(preview)
            If results.Count <> 1 OrElse results(0).StairGeometries.Count <> 1 Then
                Throw New InvalidOperationException("Не удалось построить предварительный просмотр лестницы.")
            End If

            Return results(0).StairGeometries(0)
        End Function

    End Class

    Friend NotInheritable Class ToeSideMatcher
        Public Side As BridgeConeDesignToeSide

        Public Sub New(ByVal other As ToeSideMatcher)
            If other IsNot Nothing Then
                Side = other.Side
            End If
        End Sub

        ''' <summary>
        ''' Nothing never matches, so lists containing null entries can be searched safely.
        ''' </summary>
        Friend Function Matches(ByVal item As BridgeConeToeSideTreatmentParameters) As Boolean
            Return item IsNot Nothing AndAlso item.Side = Side
        End Function

    End Class

    Friend NotInheritable Class EndPositionMatcher
        Public Cone As BridgeConeEndDesignParameters

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Compares the end position of the result's parameters with Cone's. Both Parameters and
        ''' Cone are dereferenced without a null check.
        ''' </summary>
        Friend Function Matches(ByVal item As BridgeConeDesignGeometryResult) As Boolean
            Return item.Parameters.EndPosition = Cone.EndPosition
        End Function

    End Class

    Friend NotInheritable Class ViewStateConeMatcher
        Public State As BridgeConeDesignDialogViewState

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Matches a cone to the end position stored in the saved view state.
        ''' </summary>
        Friend Function Matches(ByVal item As BridgeConeEndDesignParameters) As Boolean
            Return item.EndPosition = State.EndPosition
        End Function

    End Class

    Friend NotInheritable Class ViewStateScreenMatcher
        Public State As BridgeConeDesignDialogViewState

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Case-insensitive device-name comparison, used to find the monitor recorded in the saved
        ''' view state.
        ''' </summary>
        Friend Function Matches(ByVal item As Screen) As Boolean
            Return String.Equals(item.DeviceName, State.MonitorDeviceName, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

    Friend NotInheritable Class RoadTransitionPreviewBuilder
        Public Cone As BridgeConeEndDesignParameters
        Public ConeIndex As Integer
        Public Owner As BridgeConeDesignDialog

        Public Sub New()
        End Sub

        Friend Function MatchesCone(ByVal item As BridgeConeDesignGeometryResult) As Boolean
            Return item.Parameters IsNot Nothing AndAlso item.Parameters.EndPosition = Cone.EndPosition
        End Function

        ''' <summary>
        ''' Builds the candidate through the owner and takes the first result whose parameters have
        ''' the same end position as the candidate's cone at ConeIndex. The matcher receives that
        ''' cone, not this builder's Cone field. Unlike the stair builders, extra results are
        ''' tolerated; only the absence of a match throws.
        ''' </summary>
        Friend Function Build(ByVal value As BridgeConeStandardRoadTransitionParameters) As BridgeConeDesignGeometryResult
            Dim matcher As PreviewResultMatcher = New PreviewResultMatcher()
            Dim candidate As BridgeConeDesignParameters = Owner.CreateStandardRoadTransitionPreviewCandidate(ConeIndex, value)
            Dim results As List(Of BridgeConeDesignGeometryResult) = Owner.context.PreviewBuilder.Invoke(candidate)

            matcher.Cone = candidate.Cones(ConeIndex)
            Dim result As BridgeConeDesignGeometryResult = results.FirstOrDefault(AddressOf matcher.Matches)
            If result Is Nothing Then
                Throw New InvalidOperationException("Полный предпросмотр сопряжения не построен.")
            End If

            Return result
        End Function

    End Class

    Friend NotInheritable Class PreviewResultMatcher
        Public Cone As BridgeConeEndDesignParameters

        Public Sub New()
        End Sub

        Friend Function Matches(ByVal item As BridgeConeDesignGeometryResult) As Boolean
            Return item.Parameters IsNot Nothing AndAlso item.Parameters.EndPosition = Cone.EndPosition
        End Function

    End Class

    Friend NotInheritable Class StandardStairPreviewBuilder
        Public ConeIndex As Integer
        Public Owner As BridgeConeDesignDialog

        ''' <summary>
        ''' Copies only ConeIndex. Owner must be assigned separately before Build is called.
        ''' </summary>
        Public Sub New(ByVal other As StandardStairPreviewBuilder)
            If other IsNot Nothing Then
                ConeIndex = other.ConeIndex
            End If
        End Sub

        ''' <summary>
        ''' Works like StairPreviewBuilder.Build, but starts from CreateStandardPreviewCandidate and
        ''' leaves the cones' Enabled flags as that method set them. It still requires exactly one
        ''' result with exactly one stair geometry.
        ''' </summary>
        Friend Function Build(ByVal candidate As BridgeConeStairDesignParameters) As BridgeConeStairGeometryResult
            Dim preview As BridgeConeDesignParameters = Owner.CreateStandardPreviewCandidate(ConeIndex)
            For Each cone As BridgeConeEndDesignParameters In preview.Cones
                cone.Stairs.Clear()
            Next

            preview.Cones(ConeIndex).Stairs.Add(candidate)
            Dim results As List(Of BridgeConeDesignGeometryResult) = Owner.context.PreviewBuilder.Invoke(preview)
            If results.Count <> 1 OrElse results(0).StairGeometries.Count <> 1 Then
                Throw New InvalidOperationException("Не удалось построить предварительный просмотр лестницы.")
            End If

            Return results(0).StairGeometries(0)
        End Function

    End Class

    ''' <summary>
    ''' These change handlers only forward to SchedulePreview.
    ''' </summary>
    Private Sub OnStandardTierCellChanged()
        Me.SchedulePreview()
    End Sub

    Private Sub OnStandardTextChanged()
        Me.SchedulePreview()
    End Sub

    Private Sub ReopenStairDesignerNow()
        ' Deferred with BeginInvoke so it runs after the current message. The cone is located by
        ' Id with ordinal comparison, and its index is used for coneCombo, which assumes the combo
        ' lists cones in working.Cones order. Both reopen fields are cleared whether or not the
        ' cone is found, but only after OpenStairDesigner returns, so they are still set while it
        ' runs.
        Me.BeginInvoke(New MethodInvoker(Sub()
                                             Dim coneIndex As Integer = working.Cones.FindIndex(Function(item) String.Equals(item.Id, reopenStairConeId, StringComparison.Ordinal))
                                             If coneIndex >= 0 Then
                                                 coneCombo.SelectedIndex = coneIndex
                                                 OpenStairDesigner(Nothing, EventArgs.Empty)
                                             End If

                                             reopenStairConeId = Nothing
                                             reopenStairId = Nothing
                                         End Sub))
    End Sub

    Private Sub ReopenRoadTransitionEditorNow()
        ' Uses the same deferral and lookup as ReopenStairDesignerNow.
        ' reopenRoadTransitionEditorState is still set while OpenStandardRoadTransitionEditor
        ' runs, and is cleared afterwards whether or not the cone is found.
        Me.BeginInvoke(New MethodInvoker(Sub()
                                             Dim coneIndex As Integer = working.Cones.FindIndex(Function(item) String.Equals(item.Id, reopenRoadTransitionConeId, StringComparison.Ordinal))
                                             If coneIndex >= 0 Then
                                                 coneCombo.SelectedIndex = coneIndex
                                                 OpenStandardRoadTransitionEditor(Nothing, EventArgs.Empty)
                                             End If

                                             reopenRoadTransitionConeId = Nothing
                                             reopenRoadTransitionEditorState = Nothing
                                         End Sub))
    End Sub

    Private Sub FitTabPages()
        For Each page As TabPage In tabs.TabPages
            page.Bounds = tabs.DisplayRectangle
        Next
    End Sub

    Private Sub ResetPreviewView()
        preview.ResetView()
    End Sub

    ''' <summary>
    ''' Makes the status label's tooltip repeat its current text.
    ''' </summary>
    Private Sub UpdateStatusToolTip()
        contentToolTip.SetToolTip(statusLabel, statusLabel.Text)
    End Sub

    Private Sub RequestSwitchSubobject()
        RequestSwitch(BridgeDeckDialogRequest.SwitchSubobject)
    End Sub

    Private Sub RequestSwitchStructure()
        RequestSwitch(BridgeDeckDialogRequest.SwitchStructure)
    End Sub

    ''' <summary>
    ''' Relies on the combo's item order matching the numeric values of BridgeConeDesignSectionRole.
    ''' With no selection (-1), the preview keeps its current role.
    ''' </summary>
    Private Sub ApplySectionRole()
        If sectionRole.SelectedIndex >= 0 Then
            preview.SectionRole = CType(sectionRole.SelectedIndex, BridgeConeDesignSectionRole)
        End If
    End Sub

    Private Sub OnPreviewInputChanged3()
        SchedulePreview()
    End Sub

    Private Sub OnTierCellChanged()
        SchedulePreview()
    End Sub

    Private Sub OnToeSideCellChanged()
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Commits a pending cell edit right away, so the grid's value-changed handling runs without
    ''' the user having to leave the cell.
    ''' </summary>
    Private Sub CommitToeSidesEdit()
        If toeSidesGrid.IsCurrentCellDirty Then
            toeSidesGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub OnPreviewInputChanged6()
        SchedulePreview()
    End Sub

    Private Sub OnPreviewInputChanged7()
        SchedulePreview()
    End Sub

    Private Sub OnPreviewInputChanged8()
        SchedulePreview()
    End Sub

    Private Sub OnPreviewInputChanged9()
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' Ignored while loadingControls is set, so filling the controls in code does not trigger
    ''' updates. Dependent toe controls are refreshed before the preview is scheduled.
    ''' </summary>
    Private Sub OnToeSettingChanged()
        If loadingControls Then
            Return
        End If

        UpdateToeControls()
        SchedulePreview()
    End Sub

    ''' <summary>
    ''' An empty string means the volume is available. Otherwise the reason is chosen in this order:
    ''' missing geometry, then the geometry's own non-blank reason, then a generic message.
    ''' </summary>
    Private Shared Function ProtectionGeometricReason(ByVal item As BridgeConeDesignGeometryResult) As String
        If item.ProtectionGeometry Is Nothing Then
            Return "Геометрия укрепления отсутствует."
        End If

        If item.ProtectionGeometry.HasGeometricVolume Then
            Return String.Empty
        End If

        If Not String.IsNullOrWhiteSpace(item.ProtectionGeometry.GeometricVolumeUnavailableReason) Then
            Return item.ProtectionGeometry.GeometricVolumeUnavailableReason
        End If

        Return "Геометрический объём укрепления недоступен."
    End Function

    ''' <summary>
    ''' Quotes a semicolon-separated CSV field only when it contains a semicolon, a quote or a line
    ''' break, doubling any inner quotes. Nothing becomes an empty field. Example: a"b;c becomes
    ''' "a""b;c".
    ''' </summary>
    Private Shared Function CsvText(ByVal value As String) As String
        Dim textValue As String = If(value, String.Empty)
        If textValue.IndexOfAny(New Char() {";"c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then
            Return textValue
        End If

        Dim quote As String = """"
        Return quote & textValue.Replace(quote, quote & quote) & quote
    End Function

    ''' <summary>
    ''' The increment is 1 for whole numbers and 0.1 for any positive decimals, so 3 decimal places
    ''' still step by 0.1.
    ''' </summary>
    Private Shared Function NumberBox(ByVal minimum As Decimal, ByVal maximum As Decimal, Optional ByVal decimals As Integer = 3) As NumericUpDown
        Return New NumericUpDown With {
            .Minimum = minimum,
            .Maximum = maximum,
            .DecimalPlaces = decimals,
            .Increment = If(decimals = 0, 1D, 0.1D),
            .ThousandsSeparator = True,
            .Dock = DockStyle.Fill
        }
    End Function

    ''' <summary>
    ''' Returned as NumericUpDown, but SetValue and ParseNasadkaNumber detect the subtype with
    ''' TryCast. There are no group separators, and the NumberStyles.Float used by
    ''' TryParseNasadkaText would not accept them.
    ''' </summary>
    Private Shared Function NasadkaNumberBox(ByVal minimum As Decimal, ByVal maximum As Decimal, Optional ByVal decimals As Integer = 3) As NumericUpDown
        Return New NasadkaNumericUpDown With {
            .Minimum = minimum,
            .Maximum = maximum,
            .DecimalPlaces = decimals,
            .Increment = If(decimals = 0, 1D, 0.1D),
            .ThousandsSeparator = False,
            .Dock = DockStyle.Fill
        }
    End Function

    ''' <summary>
    ''' Rejects NaN, infinities and values outside the Decimal range. Instead of clamping, it widens
    ''' Minimum or Maximum to include the value: with a range of 0–10, a value of 12.5 raises
    ''' Maximum to 12.5. For the subtype, SetUneditedValue must follow the Value assignment so the
    ''' exact double is kept.
    ''' </summary>
    Private Shared Sub SetValue(ByVal control As NumericUpDown, ByVal value As Double)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidOperationException("Значение числового параметра должно быть конечным.")
        End If

        Dim decimalValue As Decimal
        Try
            decimalValue = New Decimal(value)
        Catch exception As OverflowException
            Throw New InvalidOperationException("Значение числового параметра выходит за допустимый числовой диапазон.", exception)
        End Try

        If decimalValue < control.Minimum Then
            control.Minimum = decimalValue
        End If
        If decimalValue > control.Maximum Then
            control.Maximum = decimalValue
        End If
        control.Value = decimalValue

        Dim nasadkaControl As NasadkaNumericUpDown = TryCast(control, NasadkaNumericUpDown)
        If nasadkaControl IsNot Nothing Then
            nasadkaControl.SetUneditedValue(value)
        End If
    End Sub

    ''' <summary>
    ''' The "R" format with invariant culture gives text that round-trips back to the same double
    ''' when read with invariant culture, as ParseFinite does first.
    ''' </summary>
    Private Shared Function FormatFinite(ByVal value As Double) As String
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidOperationException("Параметр отметок бровки должен быть конечным числом.")
        End If

        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Tries invariant culture, then the current culture. Float style has no thousands option, so
    ''' "1,5" fails under invariant culture and is read as 1.5 under a culture that uses a comma for
    ''' decimals. Parsed NaN or infinity also throws.
    ''' </summary>
    Private Shared Function ParseFinite(ByVal control As TextBox, ByVal caption As String) As Double
        Dim invariantStyle As NumberStyles = NumberStyles.Float
        Dim textValue As String = control.Text.Trim()
        Dim value As Double
        If (Not Double.TryParse(textValue, invariantStyle, CultureInfo.InvariantCulture, value) AndAlso
            Not Double.TryParse(textValue, invariantStyle, CultureInfo.CurrentCulture, value)) OrElse
           Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New InvalidOperationException(caption & " должен быть конечным числом.")
        End If

        Return value
    End Function

    ''' <summary>
    ''' Uses the exact value of the subtype when one is available. Otherwise it parses the typed
    ''' InputText, or the Text of a plain NumericUpDown.
    ''' </summary>
    Private Shared Function ParseNasadkaNumber(ByVal control As NumericUpDown, ByVal caption As String) As Double
        Dim nasadkaControl As NasadkaNumericUpDown = TryCast(control, NasadkaNumericUpDown)
        Dim value As Double
        If nasadkaControl IsNot Nothing AndAlso nasadkaControl.TryGetExactValue(value) Then
            Return value
        End If

        Dim textValue As String = (If(nasadkaControl IsNot Nothing, nasadkaControl.InputText, control.Text)).Trim()
        If Not BridgeConeDesignDialog.TryParseNasadkaText(textValue, value) Then
            Throw New InvalidOperationException(caption & " должна быть конечным числом.")
        End If

        Return value
    End Function

    ''' <summary>
    ''' Tries the current culture, then invariant culture, then a new instance of the current
    ''' culture created without user overrides, so customized separators fall back to the culture's
    ''' defaults. Invariant culture has an empty name, so the third step is skipped for it. NaN and
    ''' infinity count as failure.
    ''' </summary>
    Private Shared Function TryParseNasadkaText(ByVal textValue As String, ByRef value As Double) As Boolean
        Dim parsed As Boolean = Double.TryParse(textValue, NumberStyles.Float, CultureInfo.CurrentCulture, value)
        If Not parsed Then
            parsed = Double.TryParse(textValue, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End If

        If Not parsed AndAlso Not String.IsNullOrEmpty(CultureInfo.CurrentCulture.Name) Then
            parsed = Double.TryParse(textValue, NumberStyles.Float, New CultureInfo(CultureInfo.CurrentCulture.Name, False), value)
        End If

        Return parsed AndAlso Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Private Shared Function CaptionLabel(ByVal text As String) As Label
        Return New Label With {
            .Text = text,
            .AutoSize = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Margin = New Padding(3, 7, 8, 3)
        }
    End Function

    ''' <summary>
    ''' Even-indexed columns size to their content (captions) and odd-indexed columns take 50% each.
    ''' For example, 4 columns become AutoSize, 50%, AutoSize, 50%. No row styles are added.
    ''' </summary>
    Private Shared Function MakeTable(ByVal columns As Integer, ByVal rows As Integer) As TableLayoutPanel
        Dim table As TableLayoutPanel = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = columns,
            .RowCount = rows
        }

        For columnIndex = 0 To columns - 1
            table.ColumnStyles.Add(New ColumnStyle(If(columnIndex Mod 2 = 0, SizeType.AutoSize, SizeType.Percent), If(columnIndex Mod 2 = 0, 0.0F, 50.0F)))
        Next

        Return table
    End Function

    ''' <summary>
    ''' Creates no column styles. AddField supplies a 52/48 split the first time a field is added.
    ''' </summary>
    Private Shared Function FormLayout() As TableLayoutPanel
        Return New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 2,
            .Padding = New Padding(10)
        }
    End Function

    ''' <summary>
    ''' Appends an auto-sized row at the current RowCount, with the caption in column 0 and the
    ''' control in column 1. Number boxes are fixed at their preferred height. Column styles are
    ''' added only if none exist yet, so tables from MakeTable keep their own.
    ''' </summary>
    Private Shared Sub AddField(ByVal layout As TableLayoutPanel, ByVal caption As String, ByVal control As Control)
        Dim rowIndex As Integer = layout.RowCount
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim captionControl As Label = CaptionLabel(caption)
        captionControl.Dock = DockStyle.Fill
        layout.Controls.Add(captionControl, 0, rowIndex)
        control.Margin = New Padding(3, 4, 3, 4)
        control.Dock = DockStyle.Top
        Dim numberControl As NumericUpDown = TryCast(control, NumericUpDown)
        If numberControl IsNot Nothing Then
            numberControl.Height = numberControl.PreferredHeight
        End If
        layout.Controls.Add(control, 1, rowIndex)
        If layout.ColumnStyles.Count = 0 Then
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0F))
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0F))
        End If
    End Sub

    ''' <summary>
    ''' Appends an auto-sized row whose control spans both columns.
    ''' </summary>
    Private Shared Sub AddFullWidthControl(ByVal layout As TableLayoutPanel, ByVal control As Control)
        Dim rowIndex As Integer = layout.RowCount
        layout.RowCount += 1
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        control.Margin = New Padding(3, 7, 3, 7)
        layout.Controls.Add(control, 0, rowIndex)
        layout.SetColumnSpan(control, 2)
    End Sub

End Class
