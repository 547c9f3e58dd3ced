' Saves a built DWG drawing as a new DWG model in a "Чертежи" folder beside the bridge's owner
' model, then asks the host to open it. Store runs in two phases. In the first, creating the
' folder and model, copying the drawing and saving, any failure rolls back what this call created.
' In the second, activation, a failure is reported but the saved model is kept. When a
' BuildOperationContext is given, each step names its stage there, and WrapFailure turns plain
' exceptions into BuildStageException carrying that stage.
Imports Topomatic.ApplicationPlatform
Imports Topomatic.ApplicationPlatform.Core
Imports Topomatic.ApplicationPlatform.Plugins
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeDrawingPersistence
    Private Const DrawingsFolderName As String = "Чертежи"
    Private Const DrawingModelType As String = "application/dwg"

    Private Sub New()
    End Sub

    Friend Shared Function Store(
            context As BridgeSectionContext,
            draft As Topomatic.Dwg.Drawing,
            desiredFileName As String,
            Optional operation As BuildOperationContext = Nothing) As IProjectModel

        ' A context without a Record is rejected as null, because ResolveOwnerModel searches the
        ' record's entities first.
        If context Is Nothing OrElse context.Record Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        If draft Is Nothing Then Throw New ArgumentNullException(NameOf(draft))

        SetStage(operation, "Подготовка места хранения чертежа")

        Dim ownerModel = PluginCoreOps.FindFolderModel(ResolveOwnerModel(context))
        If ownerModel Is Nothing Then
            Throw New InvalidOperationException("Не удалось найти папку модели мостов.")
        End If
        Dim drawingsFolder As IProjectModel = Nothing
        Dim drawingsFolderWasCreated As Boolean
        Dim snapshotFileName As String = Nothing
        Dim snapshotModel As IProjectModel = Nothing
        Dim snapshotWasWritable As Boolean

        Try
            SetStage(operation, "Создание папки чертежей")

            ' FindChild matches the name case-insensitively and throws if a non-folder already has
            ' it, so no sibling with the same name is created.
            drawingsFolder = FindChild(ownerModel, DrawingsFolderName)
            If drawingsFolder Is Nothing Then
                drawingsFolder = PluginCoreOps.CreateFolder(ownerModel, DrawingsFolderName)
                drawingsFolderWasCreated = True
            End If
            If drawingsFolder Is Nothing Then
                Throw New InvalidOperationException("Не удалось создать папку «Чертежи».")
            End If

            Dim existingNames = GetLoadedChildren(drawingsFolder).Select(Function(item) PluginCoreOps.GetFileName(item)).Where(Function(item) Not String.IsNullOrWhiteSpace(item)).ToArray()
            ' Non-blank names already in the folder are passed so that NextSnapshotFileName can
            ' choose the new model's file name.
            snapshotFileName = BridgeDrawingGeometry.NextSnapshotFileName(desiredFileName, existingNames)

            SetStage(operation, "Создание DWG-модели")

            snapshotModel = PluginCoreOps.CreateModel(drawingsFolder, DrawingModelType, snapshotFileName)
            If snapshotModel Is Nothing Then
                Throw New InvalidOperationException("Среда проекта не создала DWG-модель.")
            End If

            snapshotModel.LockWrite()
            ' The flag tells the catch block that a write lock is held and must be released before
            ' the model is removed.
            snapshotWasWritable = True

            SetStage(operation, "Передача чертежа в DWG-модель")

            Dim target = ResolveDrawing(snapshotModel)
            ' Assign transfers the draft's content into the model's drawing; UpdateBounds then
            ' recomputes its extents.
            target.Assign(draft)
            target.UpdateBounds()

            SetStage(operation, "Сохранение DWG-модели")

            ' Modified is set before unlocking. The code expects the host to save on unlock and
            ' clear the flag, so a flag still set means the save was not confirmed and the call
            ' fails.
            snapshotModel.Modified = True
            snapshotModel.UnlockWrite()
            ' The flag is cleared before the Modified check, so a failure there does not try to
            ' unlock a second time.
            snapshotWasWritable = False
            If snapshotModel.Modified Then
                Throw New InvalidOperationException("Среда проекта не подтвердила сохранение DWG-модели.")
            End If

        Catch failure As Exception
            ' The stage is captured before cleanup so that the wrapped error names the step that
            ' failed.
            Dim originalStage = If(operation Is Nothing, Nothing, operation.Stage)
            Dim cleanupFailures As New List(Of Exception)()

            If snapshotWasWritable AndAlso snapshotModel IsNot Nothing Then
                Try
                    snapshotModel.UnlockWrite()
                Catch lockFailure As Exception
                    cleanupFailures.Add(New InvalidOperationException("Не удалось снять блокировку с созданной DWG-модели.", lockFailure))
                End Try
            End If

            If snapshotModel IsNot Nothing Then
                Try
                    ' The model is created inside drawingsFolder, so the folder is set whenever
                    ' snapshotModel is.
                    drawingsFolder.Remove(snapshotModel, True)
                Catch removeFailure As Exception
                    cleanupFailures.Add(New InvalidOperationException("Не удалось удалить созданную DWG-модель.", removeFailure))
                End Try
            End If

            If drawingsFolderWasCreated AndAlso drawingsFolder IsNot Nothing Then
                Try
                    ' The folder is removed only if this call created it and it is now empty.
                    If GetLoadedChildren(drawingsFolder).Length = 0 Then ownerModel.Remove(drawingsFolder, True)
                Catch removeFolderFailure As Exception
                    cleanupFailures.Add(New InvalidOperationException("Не удалось удалить созданную папку «Чертежи».", removeFolderFailure))
                End Try
            End If

            If cleanupFailures.Count > 0 Then
                Dim actualFileName = If(String.IsNullOrWhiteSpace(snapshotFileName), desiredFileName, snapshotFileName)
                Dim failures = New List(Of Exception) From {failure}
                failures.AddRange(cleanupFailures)
                ' The original failure comes first in the aggregate, followed by each cleanup
                ' failure; the message names the file that may remain.
                Dim aggregate = New AggregateException("Не удалось завершить очистку: документ «" & actualFileName & "» или папка «Чертежи» могли остаться в проекте.", failures)
                Throw WrapFailure(operation, originalStage, aggregate)
            End If

            ' Without an operation, or when the error is already a BuildStageException, the bare
            ' Throw rethrows it unchanged and keeps its stack trace.
            If operation Is Nothing OrElse TypeOf failure Is BuildStageException Then Throw
            Throw WrapFailure(operation, originalStage, failure)
        End Try

        Try
            SetStage(operation, "Активация сохранённого чертежа")

            Dim activation As Object = ApplicationHost.Current.Plugins.Execute("activate", snapshotModel)
            ' Only a Boolean False result counts as refusal; any other result, including Nothing,
            ' is accepted.
            If TypeOf activation Is Boolean AndAlso Not CBool(activation) Then
                Throw New InvalidOperationException("Среда проекта отклонила открытие документа.")
            End If
        Catch failure As Exception
            Dim activationFailure = New InvalidOperationException("Чертёж сохранён, но не удалось открыть его автоматически: " & failure.Message, failure)
            ' The stage here is still "Активация сохранённого чертежа", so the error is tied to
            ' opening the drawing, not to saving it.
            Throw WrapFailure(operation, If(operation Is Nothing, Nothing, operation.Stage), activationFailure)
        End Try

        Return snapshotModel
    End Function

    Private Shared Sub SetStage(operation As BuildOperationContext, stage As String)
        If operation IsNot Nothing Then operation.Stage = stage
    End Sub

    ''' <summary>
    ''' Returns the failure unchanged when there is no operation or it is already a
    ''' BuildStageException, so that stages are never nested.
    ''' </summary>
    Private Shared Function WrapFailure(operation As BuildOperationContext, stage As String, failure As Exception) As Exception
        If operation Is Nothing OrElse TypeOf failure Is BuildStageException Then Return failure
        Return New BuildStageException(stage, failure.Message, operation.SuggestedAction, "Store", failure)
    End Function

    ''' <summary>
    ''' Uses the model of the first record entity that has one, and otherwise the arrangement's
    ''' model object; it throws if neither resolves.
    ''' </summary>
    Private Shared Function ResolveOwnerModel(context As BridgeSectionContext) As IProjectModel
        Dim owner As IProjectModel = Nothing
        If context.Record IsNot Nothing Then
            For Each entity In context.Record.Entities
                owner = PluginCoreOps.FindModel(entity)
                If owner IsNot Nothing Then Exit For
            Next
        End If
        If owner Is Nothing AndAlso context.Arrangement IsNot Nothing Then
            owner = PluginCoreOps.FindModel(BridgeModelRuntime.GetModelObject(context.Arrangement))
        End If
        If owner Is Nothing Then
            Throw New InvalidOperationException("Модель-владелец выбранного моста не найдена.")
        End If
        Return owner
    End Function

    Private Shared Function FindChild(folder As IProjectModel, name As String) As IProjectModel
        For Each child In GetLoadedChildren(folder)
            If String.Equals(PluginCoreOps.GetFileName(child), name, StringComparison.OrdinalIgnoreCase) Then
                If Not String.Equals(child.ModelType, "folder", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("Рядом с моделью уже существует объект «" & name & "», который не является папкой.")
                End If
                Return child
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' GetChilds may return Nothing when the folder's children are not loaded, so the call is
    ''' retried once under a read lock, and the lock is released in Finally even if it throws.
    ''' </summary>
    Private Shared Function GetLoadedChildren(folder As IProjectModel) As IProjectModel()
        Dim children = folder.GetChilds()
        If children Is Nothing Then
            folder.LockRead()
            Try
                children = folder.GetChilds()
            Finally
                folder.UnlockRead()
            End Try
        End If
        If children Is Nothing Then
            Throw New InvalidOperationException("Среда проекта не предоставила список дочерних моделей папки.")
        End If
        Return children
    End Function

    ''' <summary>
    ''' Accepts a model that is a Drawing itself or an IDrawingContainer with a non-null Drawing;
    ''' the error names the actual type to help diagnose other model kinds.
    ''' </summary>
    Private Shared Function ResolveDrawing(model As IProjectModel) As Topomatic.Dwg.Drawing
        Dim instance = model.Model
        Dim directDrawing = TryCast(instance, Topomatic.Dwg.Drawing)
        If directDrawing IsNot Nothing Then Return directDrawing
        Dim drawingContainer = TryCast(instance, IDrawingContainer)
        If drawingContainer IsNot Nothing AndAlso drawingContainer.Drawing IsNot Nothing Then Return drawingContainer.Drawing

        Dim typeName = If(instance Is Nothing, "Nothing", instance.GetType().FullName)
        Throw New InvalidOperationException("DWG-модель не предоставила Drawing или IDrawingContainer. Тип: " & typeName & ".")
    End Function
End Class
