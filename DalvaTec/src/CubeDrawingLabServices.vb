' Wraps the file dialogs and message boxes of the drawing lab, with Russian captions, so each
' interaction returns a plain value or nothing. Every member is Overridable so callers can
' substitute them without real dialogs.
Imports System.IO

Public Class CubeDrawingLabServices
    Public Overridable Function ChooseOpenPath(owner As IWin32Window) As String
        Using dialog As New OpenFileDialog()
            dialog.Title = "Открыть чертёж"
            dialog.Filter = "Чертёж лаборатории (*.ibsheet)|*.ibsheet"
            dialog.DefaultExt = "ibsheet"
            dialog.CheckFileExists = True
            ' Any result other than OK, including closing the dialog, yields Nothing.
            If dialog.ShowDialog(owner) <> DialogResult.OK Then
                Return Nothing
            End If
            Return dialog.FileName
        End Using
    End Function

    Public Overridable Function ChooseSavePath(owner As IWin32Window, currentPath As String) As String
        Using dialog As New SaveFileDialog() With {
            .Title = "Сохранить чертёж",
            .Filter = "Чертёж лаборатории (*.ibsheet)|*.ibsheet",
            .DefaultExt = "ibsheet",
            .AddExtension = True}
            ' Offers only the file name of the current path, or a default name for a new drawing.
            dialog.FileName = If(String.IsNullOrEmpty(currentPath), "cube-drawing.ibsheet", Path.GetFileName(currentPath))
            If dialog.ShowDialog(owner) <> DialogResult.OK Then
                Return Nothing
            End If
            Return dialog.FileName
        End Using
    End Function

    Public Overridable Function ConfirmUnsaved(owner As IWin32Window) As DialogResult
        ' Yes, No and Cancel are returned as-is for the caller to act on.
        Return MessageBox.Show(owner, "Сохранить изменения чертежа?", "Лаборатория чертежей", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
    End Function

    Public Overridable Sub ShowError(owner As IWin32Window, message As String)
        MessageBox.Show(owner, message, "Лаборатория чертежей", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
