Imports System.Windows.Forms

''' <summary>
''' File dialogs of the plug-in.
''' </summary>
Public NotInheritable Class FuncFiles

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Asks for the path of a file to save, with the given title and filter (for example
    ''' "AutoCAD files (*.dwg)|*.dwg|All files (*.*)|*.*"). Returns an empty string when the user
    ''' cancels.
    ''' </summary>
    Public Shared Function FuncSaveFilePathName(title As String, filter As String) As String
        Using dialog As New SaveFileDialog()
            dialog.Title = If(title, String.Empty)
            dialog.Filter = If(filter, String.Empty)
            dialog.OverwritePrompt = True
            dialog.AddExtension = True
            If dialog.ShowDialog() <> DialogResult.OK Then Return String.Empty
            Return dialog.FileName
        End Using
    End Function

End Class
