' Tints Fluent ribbon buttons and toggle buttons with a mint background and adds status text to
' their tooltips or screen tips, driven by a map from topic strings to presentation data. Update
' is the entry point: it drops tracked controls that are no longer valid, rescans the visual trees
' of every presentation source on the calling thread when discovery is due, and then applies each
' topic's data to its controls. Each tracked control has a ControlState that captures the original
' background and tooltip, as a local value or a binding, so that Restore can put them back. Screen
' tip text is handled by a nested ScreenTipTextState. Controls leave tracking only through
' RemoveControl, which restores them and makes the next Update rescan at once.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Threading

Friend NotInheritable Class BridgeRibbonPresentationAdapter
	''' <summary>
	''' Discovery is retried until the tracked controls cover at least this many distinct topics.
	''' </summary>
	Private Const RequiredTopicCount As Integer = 9
	''' <summary>
	''' Wait between rescans while fewer topics than required have been found.
	''' </summary>
	Private Shared ReadOnly IncompleteDiscoveryDelay As TimeSpan = TimeSpan.FromSeconds(3)
	''' <summary>
	''' One frozen brush shared by all controls; reference equality with it is how the code tells
	''' whether a background still holds the value written here.
	''' </summary>
	Private Shared ReadOnly MintBackground As System.Windows.Media.Brush = CreateMintBackground()
	Private ReadOnly states As New Dictionary(Of FrameworkElement, ControlState)()
	''' <summary>
	''' Date.MinValue in nextDiscoveryUtc means scan on the next Update, and Date.MaxValue means no
	''' scan until a removal resets it.
	''' </summary>
	Private discoveryNeeded As Boolean = True
	Private nextDiscoveryUtc As DateTime = Date.MinValue

	Friend Sub Update(statusByTopic As IDictionary(Of String, BridgeRibbonTopicPresentation))
		' A null map, or a Fluent assembly whose major version is not 5, restores and forgets
		' every control, so nothing is styled.
		If statusByTopic Is Nothing OrElse GetType(Fluent.Ribbon).Assembly.GetName().Version.Major <> 5 Then
			Clear()
			Return
		End If
		' Pruning runs first because each removal resets the discovery time, so a replaced control
		' can be picked up in this same call.
		RemoveInvalidControls()
		If discoveryNeeded AndAlso DateTime.UtcNow >= nextDiscoveryUtc Then DiscoverControls()
		' Controls whose topic is missing from the map keep whatever background and tooltip they
		' currently have; they are not restored.
		For Each state As ControlState In states.Values.ToArray()
			Dim status As BridgeRibbonTopicPresentation = Nothing
			If statusByTopic.TryGetValue(state.Topic, status) Then
				' Mint is applied only when the topic is built and is not the current help
				' selection; otherwise the captured background comes back.
				state.ApplyBackground(status.Built AndAlso Not BridgeHelpSelection.IsSelected(state.Topic))
				state.ApplyToolTip(status.Text)
			End If
		Next
	End Sub

	''' <summary>
	''' Restores every tracked control and schedules an immediate rescan.
	''' </summary>
	Friend Sub Clear()
		For Each element As FrameworkElement In states.Keys.ToArray()
			RemoveControl(element)
		Next
		discoveryNeeded = True
		nextDiscoveryUtc = Date.MinValue
	End Sub

	Private Sub DiscoverControls()
		For Each match As KeyValuePair(Of FrameworkElement, String) In FindTargetControls()
			' Controls that are already tracked keep their existing state and captured originals.
			If states.ContainsKey(match.Key) Then Continue For
			Dim source As PresentationSource = PresentationSource.FromVisual(match.Key)
			If source Is Nothing OrElse Not match.Key.IsLoaded Then Continue For
			states.Add(match.Key, New ControlState(match.Key, match.Value, source))
			' The Unloaded handler restores a control as soon as it leaves the tree, without
			' waiting for the next Update.
			AddHandler match.Key.Unloaded, AddressOf OnControlUnloaded
		Next
		' Counts distinct topics, not controls: ten controls covering 7 topics leave discovery
		' pending, with a retry 3 seconds later, while 9 topics switch it off.
		discoveryNeeded = states.Values.Select(Function(state) state.Topic).Distinct(StringComparer.Ordinal).Count() < RequiredTopicCount
		nextDiscoveryUtc = If(discoveryNeeded, DateTime.UtcNow.Add(IncompleteDiscoveryDelay), Date.MaxValue)
	End Sub

	Private Sub RemoveInvalidControls()
		For Each element As FrameworkElement In states.Keys.ToArray()
			If Not states(element).IsCurrent Then RemoveControl(element)
		Next
	End Sub

	Private Sub OnControlUnloaded(sender As Object, e As RoutedEventArgs)
		Dim element As FrameworkElement = TryCast(sender, FrameworkElement)
		If element IsNot Nothing Then RemoveControl(element)
	End Sub

	Private Sub RemoveControl(element As FrameworkElement)
		Dim state As ControlState = Nothing
		If element Is Nothing OrElse Not states.TryGetValue(element, state) Then Return
		' The handler is detached before the state is restored and dropped, so the element holds
		' no reference back to this adapter.
		RemoveHandler element.Unloaded, AddressOf OnControlUnloaded
		state.Restore()
		states.Remove(element)
		discoveryNeeded = True
		nextDiscoveryUtc = Date.MinValue
	End Sub

	Private Shared Function FindTargetControls() As IEnumerable(Of KeyValuePair(Of FrameworkElement, String))
		Dim result As New List(Of KeyValuePair(Of FrameworkElement, String))()
		Try
			' Roots owned by another dispatcher are skipped, because reading their visual trees
			' from this thread would throw.
			For Each source As PresentationSource In PresentationSource.CurrentSources
				Dim root As DependencyObject = source.RootVisual
				Dim threadObject As DispatcherObject = root
				If root Is Nothing OrElse threadObject Is Nothing OrElse Not threadObject.Dispatcher.CheckAccess() Then Continue For
				CollectTargetControls(root, False, result)
			Next
		Catch
			' Any exception discards the whole scan, so a failed pass adds no controls.
			result.Clear()
		End Try
		Return result
	End Function

	''' <summary>
	''' Depth-first walk that matches only Fluent buttons and toggle buttons below a Fluent.Ribbon
	''' and with a non-null header; the flag is passed down so that everything under the ribbon
	''' counts.
	''' </summary>
	Private Shared Sub CollectTargetControls(node As DependencyObject, insideRibbon As Boolean,
		result As ICollection(Of KeyValuePair(Of FrameworkElement, String)))
		If node Is Nothing Then Return
		Dim inRibbon As Boolean = insideRibbon OrElse TypeOf node Is Fluent.Ribbon
		If inRibbon Then
			Dim element As FrameworkElement = TryCast(node, FrameworkElement)
			If element IsNot Nothing Then
				Dim header As Object = Nothing
				If TypeOf element Is Fluent.Button Then
					header = DirectCast(element, Fluent.Button).Header
				ElseIf TypeOf element Is Fluent.ToggleButton Then
					header = DirectCast(element, Fluent.ToggleButton).Header
				End If
				If header IsNot Nothing Then
					' The automation id identifies the control, with the element name as the
					' fallback; the header text is also given to ResolveTopic, and an empty result
					' skips the control.
					Dim controlId As String = AutomationProperties.GetAutomationId(element)
					If String.IsNullOrWhiteSpace(controlId) Then controlId = element.Name
					Dim topic As String = BridgeRibbonBuildStatus.ResolveTopic(controlId, Convert.ToString(header, System.Globalization.CultureInfo.CurrentCulture))
					If topic.Length > 0 Then result.Add(New KeyValuePair(Of FrameworkElement, String)(element, topic))
				End If
			End If
		End If
		Dim childCount As Integer
		' If the child count cannot be read, only this branch is abandoned and the walk continues
		' with its siblings.
		Try
			childCount = VisualTreeHelper.GetChildrenCount(node)
		Catch
			Return
		End Try
		For index As Integer = 0 To childCount - 1
			CollectTargetControls(VisualTreeHelper.GetChild(node, index), inRibbon, result)
		Next
	End Sub

	Private Shared Function CreateMintBackground() As System.Windows.Media.Brush
		Dim mintBrush As New SolidColorBrush(System.Windows.Media.Color.FromRgb(240, 248, 243))
		' Freezing makes the brush read-only, so one instance can be shared across every control.
		mintBrush.Freeze()
		Return mintBrush
	End Function

	''' <summary>
	''' The status is trimmed before joining: "Open" with " Built " gives "Open", two newlines, then
	''' "Built"; a null original gives "Built", and a blank status returns the original unchanged.
	''' </summary>
	Private Shared Function CombineText(originalText As String, statusText As String) As String
		Dim status As String = If(statusText, String.Empty).Trim()
		If String.IsNullOrEmpty(originalText) Then Return status
		If status.Length = 0 Then Return originalText
		Return originalText & Environment.NewLine & Environment.NewLine & status
	End Function

	Private Shared Sub RestoreBinding(target As DependencyObject, [property] As DependencyProperty, binding As BindingBase)
		' A binding expression that is still attached only needs to re-read its source; the
		' captured binding is set again only when the expression has been removed.
		Dim bindingExpression As BindingExpressionBase = BindingOperations.GetBindingExpressionBase(target, [property])
		If bindingExpression IsNot Nothing Then
			bindingExpression.UpdateTarget()
			Return
		End If
		BindingOperations.SetBinding(target, [property], binding)
	End Sub

	''' <summary>
	''' Holds one control's captured originals plus flags that record which values this instance
	''' wrote, so later writes by other code are not overwritten or undone.
	''' </summary>
	Private NotInheritable Class ControlState
		Private ReadOnly element As FrameworkElement
		Private ReadOnly control As Controls.Control
		Private ReadOnly source As PresentationSource
		Private backgroundLocal As Object
		Private backgroundBinding As BindingBase
		Private canSetBackground As Boolean
		Private toolTipLocal As Object
		Private toolTipBinding As BindingBase
		Private originalToolTip As Object
		Private screenTipState As ScreenTipTextState
		Private toggleBorder As Border
		Private toggleBorderChanged As Boolean
		Private toggleStateHandlersAttached As Boolean
		Private toggleRefreshPending As Boolean
		Private canSetToolTip As Boolean
		Private backgroundChanged As Boolean
		Private toolTipChanged As Boolean
		Private lastToolTipValue As Object
		Private Shared ReadOnly ToggleMouseOverDescriptor As DependencyPropertyDescriptor = _
			DependencyPropertyDescriptor.FromProperty(UIElement.IsMouseOverProperty, GetType(Fluent.ToggleButton))
		Private Shared ReadOnly TogglePressedDescriptor As DependencyPropertyDescriptor = _
			DependencyPropertyDescriptor.FromProperty(ButtonBase.IsPressedProperty, GetType(Fluent.ToggleButton))
		Private Shared ReadOnly ToggleCheckedDescriptor As DependencyPropertyDescriptor = _
			DependencyPropertyDescriptor.FromProperty(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, GetType(Fluent.ToggleButton))
		Friend Sub New(target As FrameworkElement, targetTopic As String, source As PresentationSource)
			element = target
			_Topic = targetTopic
			Me.source = source
			control = TryCast(target, Controls.Control)
			' Originals are captured here at discovery time, before anything is changed.
			CaptureBackground()
			CaptureToolTip()
		End Sub

		Friend ReadOnly Property Topic As String

		Friend ReadOnly Property IsCurrent As Boolean
			Get
				' Invalid when the dispatcher is shutting down, when called from another thread,
				' when the element is unloaded, or when it now sits in a different presentation
				' source from the one it was found in.
				If element.Dispatcher.HasShutdownStarted OrElse element.Dispatcher.HasShutdownFinished OrElse Not element.Dispatcher.CheckAccess() OrElse Not element.IsLoaded Then Return False
				Return ReferenceEquals(PresentationSource.FromVisual(element), source)
			End Get
		End Property

		Friend Sub ApplyBackground(applyMint As Boolean)
			If control Is Nothing Then Return
			' The baseline is captured again whenever this instance does not currently own the
			' background: either nothing was written yet, or other code has replaced the mint.
			If backgroundChanged AndAlso Not ReferenceEquals(control.Background, MintBackground) Then
				CaptureBackground()
			ElseIf Not backgroundChanged Then
				CaptureBackground()
			End If
			If canSetBackground Then
				If applyMint Then
					If Not backgroundChanged Then
						' SetCurrentValue changes the effective value without removing a binding
						' or local value, so the original source stays in place for restoring.
						control.SetCurrentValue(Controls.Control.BackgroundProperty, MintBackground)
						backgroundChanged = True
					End If
				Else
					RestoreBackground()
				End If
			End If
			' The toggle's template border is tinted separately from the control's Background.
			ApplyToggleBackground(applyMint)
		End Sub

		Friend Sub ApplyToolTip(statusText As String)
			' The baseline is captured again first if other code has replaced the tooltip since it
			' was last captured or written.
			EnsureCurrentToolTip()
			If screenTipState IsNot Nothing Then
				screenTipState.Apply(statusText)
				Return
			End If
			If Not canSetToolTip Then Return
			Dim value As String = CombineText(TryCast(originalToolTip, String), statusText)
			' Skips the write when the tooltip still shows the last written text and the new text
			' is the same.
			If toolTipChanged AndAlso SameToolTipValue(element.ToolTip, lastToolTipValue) AndAlso SameToolTipValue(lastToolTipValue, value) Then
				Return
			End If
			If toolTipChanged OrElse Not SameToolTipValue(element.ToolTip, value) Then
				element.SetCurrentValue(FrameworkElement.ToolTipProperty, value)
				toolTipChanged = True
				lastToolTipValue = value
			End If
		End Sub

		''' <summary>
		''' Each value is reverted only if it still holds what this instance wrote; if other code
		''' has changed it since, the newer value is kept.
		''' </summary>
		Friend Sub Restore()
			RestoreBackground()
			RestoreToggleBackground()
			If screenTipState IsNot Nothing AndAlso ReferenceEquals(element.ToolTip, screenTipState.Target) Then
				screenTipState.Restore()
			End If
			If Not toolTipChanged OrElse Not SameToolTipValue(element.ToolTip, lastToolTipValue) Then
				toolTipChanged = False
				Return
			End If
			If toolTipBinding IsNot Nothing Then
				RestoreBinding(element, FrameworkElement.ToolTipProperty, toolTipBinding)
			ElseIf ReferenceEquals(toolTipLocal, DependencyProperty.UnsetValue) Then
				element.ClearValue(FrameworkElement.ToolTipProperty)
			Else
				element.SetValue(FrameworkElement.ToolTipProperty, toolTipLocal)
			End If
			toolTipChanged = False
		End Sub

		Private Sub RestoreBackground()
			If Not backgroundChanged OrElse control Is Nothing Then Return
			' The background no longer holds the mint brush, so other code owns it and this
			' instance only gives up ownership.
			If Not ReferenceEquals(control.Background, MintBackground) Then
				backgroundChanged = False
				Return
			End If
			If backgroundBinding IsNot Nothing Then
				RestoreBinding(control, Controls.Control.BackgroundProperty, backgroundBinding)
			ElseIf ReferenceEquals(backgroundLocal, DependencyProperty.UnsetValue) Then
				control.ClearValue(Controls.Control.BackgroundProperty)
			Else
				control.SetValue(Controls.Control.BackgroundProperty, backgroundLocal)
			End If
			backgroundChanged = False
		End Sub

		Private Sub ApplyToggleBackground(applyMint As Boolean)
			Dim resolvedBorder As Border = ResolveToggleBorder()
			' The template can be reapplied and produce a new border; the old one is released
			' before the new one is adopted.
			If Not ReferenceEquals(resolvedBorder, toggleBorder) Then
				RestoreToggleBackground()
				toggleBorder = resolvedBorder
			End If
			If toggleBorder Is Nothing Then Return
			If applyMint Then
				AttachToggleStateHandlers()
				If Not toggleBorderChanged Then toggleBorderChanged = True
				RefreshNeutralToggleBackground()
			Else
				RestoreToggleBackground()
			End If
		End Sub

		Private Function ResolveToggleBorder() As Border
			Dim toggle As Fluent.ToggleButton = TryCast(element, Fluent.ToggleButton)
			If toggle Is Nothing Then Return Nothing
			' ApplyTemplate makes sure the template parts exist before the part named "border" is
			' looked up.
			toggle.ApplyTemplate()
			If toggle.Template Is Nothing Then Return Nothing
			Return TryCast(toggle.Template.FindName("border", toggle), Border)
		End Function

		Private Sub RestoreToggleBackground()
			DetachToggleStateHandlers()
			If toggleBorderChanged AndAlso toggleBorder IsNot Nothing Then
				' The border is asked to re-evaluate its background from its own sources instead
				' of having a saved value written back.
				toggleBorder.InvalidateProperty(Border.BackgroundProperty)
			End If
			toggleBorderChanged = False
		End Sub

		Private Sub AttachToggleStateHandlers()
			Dim toggle As Fluent.ToggleButton = TryCast(element, Fluent.ToggleButton)
			' The flag prevents registering the same listeners twice for one toggle.
			If toggle Is Nothing OrElse toggleStateHandlersAttached Then Return
			ToggleMouseOverDescriptor.AddValueChanged(toggle, AddressOf OnToggleStateChanged)
			TogglePressedDescriptor.AddValueChanged(toggle, AddressOf OnToggleStateChanged)
			ToggleCheckedDescriptor.AddValueChanged(toggle, AddressOf OnToggleStateChanged)
			toggleStateHandlersAttached = True
		End Sub

		Private Sub DetachToggleStateHandlers()
			Dim toggle As Fluent.ToggleButton = TryCast(element, Fluent.ToggleButton)
			If toggle Is Nothing OrElse Not toggleStateHandlersAttached Then Return
			ToggleMouseOverDescriptor.RemoveValueChanged(toggle, AddressOf OnToggleStateChanged)
			TogglePressedDescriptor.RemoveValueChanged(toggle, AddressOf OnToggleStateChanged)
			ToggleCheckedDescriptor.RemoveValueChanged(toggle, AddressOf OnToggleStateChanged)
			toggleStateHandlersAttached = False
		End Sub

		Private Sub OnToggleStateChanged(sender As Object, e As EventArgs)
			' Several state changes before the queued refresh runs produce only one refresh, and
			' none is queued while the border is not tinted.
			If Not toggleBorderChanged OrElse toggleRefreshPending Then Return
			toggleRefreshPending = True
			' The refresh is queued on the dispatcher at Loaded priority instead of running inside
			' the property-change notification.
			element.Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(AddressOf RefreshToggleBackground))
		End Sub

		Private Sub RefreshToggleBackground()
			toggleRefreshPending = False
			If toggleBorderChanged Then RefreshNeutralToggleBackground()
		End Sub

		''' <summary>
		''' Mint goes on the border only while the toggle is idle, meaning not hovered, pressed or
		''' checked; otherwise the template's own state colours are left alone.
		''' </summary>
		Private Sub RefreshNeutralToggleBackground()
			Dim toggle As Fluent.ToggleButton = TryCast(element, Fluent.ToggleButton)
			If toggle Is Nothing OrElse toggle.IsMouseOver OrElse toggle.IsPressed Then Return
			' The border must still be the current template part, and a border that already holds
			' the mint is left untouched.
			If toggle.IsChecked.GetValueOrDefault(False) OrElse Not ReferenceEquals(ResolveToggleBorder(), toggleBorder) OrElse
				ReferenceEquals(toggleBorder.Background, MintBackground) Then Return
			toggleBorder.SetCurrentValue(Border.BackgroundProperty, MintBackground)
		End Sub

		''' <summary>
		''' The background can be replaced only when there is a binding or the local value is unset,
		''' null or a Brush; any other local value object leaves it untouched.
		''' </summary>
		Private Sub CaptureBackground()
			backgroundChanged = False
			backgroundLocal = Nothing
			backgroundBinding = Nothing
			canSetBackground = False
			If control Is Nothing Then Return
			backgroundLocal = control.ReadLocalValue(Controls.Control.BackgroundProperty)
			backgroundBinding = BindingOperations.GetBindingBase(control, Controls.Control.BackgroundProperty)
			canSetBackground = backgroundBinding IsNot Nothing OrElse ReferenceEquals(backgroundLocal, DependencyProperty.UnsetValue) OrElse
				backgroundLocal Is Nothing OrElse TypeOf backgroundLocal Is System.Windows.Media.Brush
		End Sub

		Private Sub EnsureCurrentToolTip()
			If screenTipState IsNot Nothing Then
				If Not ReferenceEquals(element.ToolTip, screenTipState.Target) Then CaptureToolTip()
			ElseIf Not (toolTipChanged AndAlso SameToolTipValue(element.ToolTip, lastToolTipValue) OrElse
				Not toolTipChanged AndAlso SameToolTipValue(element.ToolTip, originalToolTip)) Then
				CaptureToolTip()
			End If
		End Sub

		Private Sub CaptureToolTip()
			toolTipChanged = False
			lastToolTipValue = Nothing
			originalToolTip = element.ToolTip
			toolTipLocal = element.ReadLocalValue(FrameworkElement.ToolTipProperty)
			toolTipBinding = BindingOperations.GetBindingBase(element, FrameworkElement.ToolTipProperty)
			Dim tip As Fluent.ScreenTip = TryCast(originalToolTip, Fluent.ScreenTip)
			' ScreenTip tooltips have their Text edited in place, so the tooltip property itself
			' is never set for them.
			screenTipState = If(tip Is Nothing, Nothing, New ScreenTipTextState(tip))
			' A plain tooltip is writable only when it is a string, null, unset or bound, because
			' other tooltip content is never touched.
			canSetToolTip = tip Is Nothing AndAlso
				(toolTipBinding IsNot Nothing OrElse ReferenceEquals(toolTipLocal, DependencyProperty.UnsetValue) OrElse
				toolTipLocal Is Nothing OrElse TypeOf toolTipLocal Is String)
		End Sub

		''' <summary>
		''' Strings compare by ordinal value, and everything else by reference.
		''' </summary>
		Private Shared Function SameToolTipValue(first As Object, second As Object) As Boolean
			If TypeOf first Is String AndAlso TypeOf second Is String Then
				Return String.Equals(CStr(first), CStr(second), StringComparison.Ordinal)
			End If
			Return ReferenceEquals(first, second)
		End Function
	End Class

	''' <summary>
	''' Applies the same capture, write and restore cycle to a ScreenTip's Text property.
	''' </summary>
	Private NotInheritable Class ScreenTipTextState
		Private ReadOnly targetTip As Fluent.ScreenTip
		Private originalText As String
		Private textLocal As Object
		Private textBinding As BindingBase
		Private canSetText As Boolean
		Private changed As Boolean
		Private lastAppliedText As String
		Private lastStatusText As String

		Friend Sub New(target As Fluent.ScreenTip)
			targetTip = target
			CaptureBaseline(String.Empty)
		End Sub

		Friend ReadOnly Property Target As Fluent.ScreenTip
			Get
				Return targetTip
			End Get
		End Property

		Friend Sub Apply(statusText As String)
			' If the text changed after the last write, the new text is taken as the baseline with
			' the previous status suffix removed, so the status is not appended twice.
			If changed AndAlso Not String.Equals(targetTip.Text, lastAppliedText, StringComparison.Ordinal) Then
				CaptureBaseline(lastStatusText)
			ElseIf Not changed Then
				CaptureBaseline(String.Empty)
			End If
			If Not canSetText Then Return
			Dim value As String = CombineText(originalText, statusText)
			' No write, and no ownership taken, when the text already has the combined value.
			If String.Equals(targetTip.Text, value, StringComparison.Ordinal) Then Return
			targetTip.SetCurrentValue(Fluent.ScreenTip.TextProperty, value)
			changed = True
			lastAppliedText = value
			lastStatusText = If(statusText, String.Empty).Trim()
		End Sub

		''' <summary>
		''' Reverts only when the text still matches the last write; otherwise other code owns it
		''' and ownership is simply dropped.
		''' </summary>
		Friend Sub Restore()
			If Not changed Then Return
			If Not String.Equals(targetTip.Text, lastAppliedText, StringComparison.Ordinal) Then
				changed = False
				Return
			End If
			If textBinding IsNot Nothing Then
				RestoreBinding(targetTip, Fluent.ScreenTip.TextProperty, textBinding)
			ElseIf ReferenceEquals(textLocal, DependencyProperty.UnsetValue) Then
				targetTip.ClearValue(Fluent.ScreenTip.TextProperty)
			Else
				targetTip.SetValue(Fluent.ScreenTip.TextProperty, textLocal)
			End If
			changed = False
		End Sub

		''' <summary>
		''' Records the text without any status, together with its local value or binding; this
		''' resets the write-tracking fields.
		''' </summary>
		Private Sub CaptureBaseline(previousStatus As String)
			originalText = RemoveStatusSuffix(targetTip.Text, previousStatus)
			textLocal = targetTip.ReadLocalValue(Fluent.ScreenTip.TextProperty)
			textBinding = BindingOperations.GetBindingBase(targetTip, Fluent.ScreenTip.TextProperty)
			canSetText = textBinding IsNot Nothing OrElse ReferenceEquals(textLocal, DependencyProperty.UnsetValue) OrElse
				textLocal Is Nothing OrElse TypeOf textLocal Is String
			changed = False
			lastAppliedText = Nothing
			lastStatusText = Nothing
		End Sub

		''' <summary>
		''' With status "Built", the text "Open" followed by two newlines and "Built" gives "Open",
		''' and "Built" alone gives an empty string; other text is returned unchanged.
		''' </summary>
		Private Shared Function RemoveStatusSuffix(value As String, status As String) As String
			Dim current As String = If(value, String.Empty)
			Dim cleanStatus As String = If(status, String.Empty).Trim()
			If cleanStatus.Length = 0 Then Return current
			If String.Equals(current, cleanStatus, StringComparison.Ordinal) Then Return String.Empty
			Dim suffix As String = Environment.NewLine & Environment.NewLine & cleanStatus
			If current.EndsWith(suffix, StringComparison.Ordinal) Then Return current.Substring(0, current.Length - suffix.Length)
			Return current
		End Function
	End Class
End Class
