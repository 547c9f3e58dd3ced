' Persists the bridge cone design dialog's window placement and selection as indented JSON under
' the user's local application data folder. TryLoad reads and deserializes that file, and TrySave
' writes it. Both report any failure by returning False rather than throwing. Only a state whose
' Version equals the store's CurrentVersion is accepted in either direction, so both sides must
' change together when the format changes.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json


Friend NotInheritable Class BridgeConeDesignDialogViewState

    ''' <summary>
    ''' Newtonsoft keeps this initializer when the JSON has no Version field, so such a file still
    ''' loads as version 1.
    ''' </summary>
    Public Property Version As Integer = 1
    Public Property BoundsX As Integer
    Public Property BoundsY As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property SavedDpi As Integer
    Public Property MonitorDeviceName As String
    Public Property Maximized As Boolean
    Public Property SectionKey As String
    Public Property EndPosition As BridgeConeDesignEndPosition
    Public Property PreviewMode As Integer
    Public Property SectionRole As BridgeConeDesignSectionRole

End Class


Friend NotInheritable Class BridgeConeDesignDialogViewStateStore

    Private Const CurrentVersion As Integer = 1

    Private Sub New()
    End Sub

    Friend Shared Function GetDefaultPath() As String
        Return Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Mirobex",
            "BridgeConeDesignDialog",
            "view-state-v1.json")
    End Function


    ''' <summary>
    ''' Gives False and a Nothing state for a blank path, a missing file, JSON that deserializes to
    ''' Nothing, a version mismatch, or any exception such as malformed JSON or an IO error.
    ''' </summary>
    Friend Shared Function TryLoad(filePath As String, ByRef state As BridgeConeDesignDialogViewState) As Boolean
        state = Nothing
        If String.IsNullOrWhiteSpace(filePath) Then
            Return False
        End If

        Try
            Dim fullPath As String = Path.GetFullPath(filePath)
            If Not File.Exists(fullPath) Then
                Return False
            End If

            Dim loadedState As BridgeConeDesignDialogViewState =
                JsonConvert.DeserializeObject(Of BridgeConeDesignDialogViewState)(
                    File.ReadAllText(fullPath, Encoding.UTF8))
            If loadedState Is Nothing OrElse loadedState.Version <> CurrentVersion Then
                Return False
            End If

            state = loadedState
            Return True
        Catch
            state = Nothing
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Refuses a blank path, a Nothing state or a non-current version before it touches the disk.
    ''' </summary>
    Friend Shared Function TrySave(filePath As String,
                                   state As BridgeConeDesignDialogViewState) As Boolean
        If String.IsNullOrWhiteSpace(filePath) OrElse
               state Is Nothing OrElse
               state.Version <> CurrentVersion Then
            Return False
        End If

        Dim tempPath As String = Nothing
        Try
            Dim fullPath As String = Path.GetFullPath(filePath)
            Dim directoryPath As String = Path.GetDirectoryName(fullPath)
            If String.IsNullOrWhiteSpace(directoryPath) OrElse
                   String.IsNullOrWhiteSpace(Path.GetFileName(fullPath)) Then
                Return False
            End If

            Directory.CreateDirectory(directoryPath)

            ' The unique temporary file sits in the target's directory, so the swap below stays on
            ' one volume and the target is never left half-written.
            tempPath = fullPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Dim json As String = JsonConvert.SerializeObject(state, Formatting.Indented)
            File.WriteAllText(tempPath,
                              json,
                              New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))

            ' File.Replace needs an existing destination and File.Move needs an absent one.
            ' Passing Nothing to Replace keeps no backup copy.
            If File.Exists(fullPath) Then
                File.Replace(tempPath, fullPath, Nothing)
            Else
                File.Move(tempPath, fullPath)
            End If

            ' Clearing the path tells Finally the temp file was consumed. On failure, Finally
            ' deletes any leftover and ignores errors from that cleanup.
            tempPath = Nothing
            Return True
        Catch
            Return False
        Finally
            If Not String.IsNullOrWhiteSpace(tempPath) Then
                Try
                    If File.Exists(tempPath) Then File.Delete(tempPath)
                Catch
                End Try
            End If
        End Try
    End Function

End Class
