' Maps voice command ids to the full type names of editor dialogs and closes the matching open
' window. TryCloseCommand chooses the allowed type names (every listed name for "*current*") and
' then finds a target form. For "*current*" that is only the active form; otherwise it is the
' active form, or else the most recent matching open form. TryClose checks the form again, refuses
' if it has a visible owned form, clears a boolean field on some forms through reflection, and
' closes the form with Cancel. To qualify, a form must be visible, enabled both in WinForms and
' natively, come from this assembly, and have exactly a listed type name.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Friend NotInheritable Class BridgeVoiceWindowCloser

    ''' <summary>
    ''' Native enabled state is checked separately because a window can be disabled at the Win32
    ''' level while Form.Enabled still reads True.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="IsWindowEnabled")>
    Private Shared Function IsWindowEnabled(hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Keys are compared ordinally. The three drawing commands share one dialog type and are told
    ''' apart later by MatchesCommand. CreateConesPillars accepts either of two dialog types.
    ''' </summary>
    Private Shared ReadOnly WindowTypes As New Dictionary(Of String, String())(StringComparer.Ordinal) From {
        {"BridgeStructureParameters", {"DalvaTec.BridgeStructureParametersDialog"}},
        {"PlacementFixedBeams", {"DalvaTec.FormPlacementBeams"}},
        {"BridgeFences", {"DalvaTec.BridgeFenceDialog"}},
        {"BridgeRoadPavement", {"DalvaTec.BridgeRoadPavementDialog"}},
        {"BridgeTransitionSlabs", {"DalvaTec.BridgeTransitionSlabDialog"}},
        {"BridgeCreateMonolithicSlab", {"DalvaTec.BridgeMonolithicSlabDialog"}},
        {"CreateMonolitSetesBeams", {"DalvaTec.BridgeMonolithDialog"}},
        {"CreateMiddlePillarsBridge", {"DalvaTec.FormCreateMiddlePillars"}},
        {"CreateLastPillarsBridge", {"DalvaTec.FormCreateLastPillars"}},
        {"CreateConesPillars", {"DalvaTec.BridgeConeDesignDialog", "DalvaTec.BridgeConeStairDesignerDialog"}},
        {"CreateBridgeStructure", {"DalvaTec.BridgeCreateStructureDialog"}},
        {"BridgeDeckClipStructure", {"DalvaTec.BridgeDeckClipDialog"}},
        {"BridgeRotateStructure", {"DalvaTec.BridgeRotateStructureDialog"}},
        {"EditMirobexBridgeAppearance", {"DalvaTec.BridgeAppearanceDialog"}},
        {"BridgeElementDesigner", {"DalvaTec.BridgeCustomBeamConstructorDialog"}},
        {"BridgeRackDesigner", {"DalvaTec.BridgeCustomRackConstructorDialog"}},
        {"BridgeDrawingPlan", {"DalvaTec.BridgeDrawingDialog"}},
        {"BridgeDrawingGeneral", {"DalvaTec.BridgeDrawingDialog"}},
        {"BridgeDrawingDeckCrossSection", {"DalvaTec.BridgeDrawingDialog"}},
        {"CheckMirobexUpdates", {"DalvaTec.Deployment.UpdateDialog"}},
        {"ActivateModule", {"DalvaTec.FormRegistration"}},
        {"BridgeSection", {"DalvaTec.BridgeSectionPlacementForm"}},
        {"BridgeHelp", {"DalvaTec.BridgeHelpDialog"}}
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Закрывает именно то окно редактора, которое уже отмечено локально-выданной командой.
    ''' </summary>
    Friend Shared Function TryCloseCommand(commandId As String) As Boolean

        ' The drawing menu is closed through the window registry, not through the type table.
        If commandId = "BridgeDrawings" Then
            Return RopExample1.BridgeVoiceWindowRegistry.CloseDrawingMenu()
        End If

        ' This command never closes a window here.
        If commandId = "LoadMirobex" Then
            Return False
        End If

        Dim allowedTypeNames() As String = Nothing

        If commandId = "*current*" Then
            ' Distinct removes the repeated drawing-dialog name. The result is the union of all
            ' listed types.
            allowedTypeNames = WindowTypes.Values _
                .SelectMany(Function(item) item) _
                .Distinct() _
                .ToArray()
        ElseIf Not WindowTypes.TryGetValue(commandId, allowedTypeNames) Then
            ' An unknown command id closes nothing.
            Return False
        End If

        ' The form's type must come from this very assembly, so a class with the same full name in
        ' another assembly is never matched.
        Dim expectedAssembly = GetType(BridgeVoiceWindowCloser).Assembly
        Dim targetForm As Form

        If commandId = "*current*" Then
            ' For "*current*" only the active form is considered, and MatchesCommand is not
            ' applied.
            targetForm = Form.ActiveForm
            If Not IsAllowed(targetForm, allowedTypeNames, expectedAssembly) Then
                Return False
            End If
        Else
            targetForm = FindWindow(allowedTypeNames, expectedAssembly, commandId)
        End If

        ' TryClose runs IsAllowed again on the chosen form before closing it.
        Return targetForm IsNot Nothing AndAlso TryClose(targetForm, allowedTypeNames, expectedAssembly)

    End Function

    Friend Shared Function IsAllowed(form As Form, allowedTypeNames As IEnumerable(Of String), expectedAssembly As Assembly) As Boolean

        ' Null checks come first so the later property reads are safe. A form without a handle
        ' skips the native check instead of forcing a handle to be created.
        Return form IsNot Nothing AndAlso
               allowedTypeNames IsNot Nothing AndAlso
               expectedAssembly IsNot Nothing AndAlso
               form.Visible AndAlso
               form.Enabled AndAlso
               (Not form.IsHandleCreated OrElse IsWindowEnabled(form.Handle)) AndAlso
               Object.ReferenceEquals(form.GetType().Assembly, expectedAssembly) AndAlso
               allowedTypeNames.Contains(form.GetType().FullName, StringComparer.Ordinal)

    End Function

    Friend Shared Function TryClose(form As Form, allowedTypeNames As IEnumerable(Of String), expectedAssembly As Assembly) As Boolean

        If Not IsAllowed(form, allowedTypeNames, expectedAssembly) Then
            Return False
        End If

        ' Не закрываем главное окно, если пользователь уже оставил его активным с дочерним диалогом.
        If form.OwnedForms.Any(Function(item) item.Visible) Then
            Return False
        End If

        ResetLegacyFlag(form)
        ' Setting Cancel before Close makes a modal ShowDialog return Cancel.
        form.DialogResult = System.Windows.Forms.DialogResult.Cancel
        form.Close()
        ' A modal dialog stays visible until its ShowDialog loop ends, so the last clause treats
        ' it as closed while its DialogResult is still Cancel. A closed modeless form passes
        ' through IsDisposed or Not Visible instead.
        Return form.IsDisposed OrElse Not form.Visible OrElse
               (form.Modal AndAlso form.DialogResult = System.Windows.Forms.DialogResult.Cancel)

    End Function

    Private Shared Function FindWindow(allowedTypeNames As IEnumerable(Of String), expectedAssembly As Assembly, commandId As String) As Form

        Dim activeForm As Form = Form.ActiveForm

        If IsAllowed(activeForm, allowedTypeNames, expectedAssembly) AndAlso MatchesCommand(activeForm, commandId) Then

            Return activeForm

        End If

        ' Walks from the end of OpenForms, so the most recently opened matching form wins.
        For index As Integer = Application.OpenForms.Count - 1 To 0 Step -1

            Dim item = Application.OpenForms(index)

            If IsAllowed(item, allowedTypeNames, expectedAssembly) AndAlso MatchesCommand(item, commandId) Then

                Return item

            End If

        Next

        Return Nothing

    End Function

    Private Shared Function MatchesCommand(form As Form, commandId As String) As Boolean

        ' Non-drawing forms always match. A drawing dialog matches only when its CommandId equals
        ' the command exactly, so BridgeDrawingPlan will not close a dialog opened for
        ' BridgeDrawingGeneral.
        Dim drawingDialog = TryCast(form, BridgeDrawingDialog)

        Return drawingDialog Is Nothing OrElse
               String.Equals(drawingDialog.CommandId, commandId, StringComparison.Ordinal)

    End Function

    Private Shared Sub ResetLegacyFlag(form As Form)

        Dim fieldName As String = Nothing

        ' Matched on the short type name. Forms not named here skip the reflection step entirely.
        Select Case form.GetType().Name
            Case "FormPlacementBeams", "BridgeMonolithDialog"
                fieldName = "boolShowDlg"
            Case "FormCreateMiddlePillars",
                 "FormCreateLastPillars",
                 "FormCreateConeLastPillars",
                 "FormRegistration"
                fieldName = "boolShow"
        End Select

        If fieldName Is Nothing Then
            Return
        End If

        Dim field = form.GetType().GetField(
            fieldName,
            BindingFlags.Instance Or
            BindingFlags.Public Or
            BindingFlags.NonPublic)

        ' The field is set only when it exists and is Boolean. A missing field or a different type
        ' is silently ignored.
        If field IsNot Nothing AndAlso field.FieldType Is GetType(Boolean) Then
            field.SetValue(form, False)
        End If

    End Sub

End Class
