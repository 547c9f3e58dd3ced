' Chooses a utility root: the configured path if its layout is valid, otherwise the default,
' otherwise Nothing. A layout is valid only when FileResources\Sample, FileResources\SHPForms and
' TopomaticRobur\DesignBridge all exist beneath it.
Imports System.IO

Namespace Deployment

    Public NotInheritable Class UtilityPathPolicy

        Private Sub New()
        End Sub

        Public Shared Function Resolve(configuredPath As String,
                                       defaultPath As String) As String
            If IsValid(configuredPath) Then
                Return configuredPath
            ElseIf IsValid(defaultPath) Then
                Return defaultPath
            End If

            Return Nothing
        End Function

        Private Shared Function IsValid(rootPath As String) As Boolean
            If String.IsNullOrWhiteSpace(rootPath) Then Return False
            Try
                Return Directory.Exists(Path.Combine(rootPath,
                        "FileResources", "Sample")) AndAlso
                    Directory.Exists(Path.Combine(rootPath,
                        "FileResources", "SHPForms")) AndAlso
                    Directory.Exists(Path.Combine(rootPath,
                        "TopomaticRobur", "DesignBridge"))
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                    TypeOf ex Is NotSupportedException OrElse
                    TypeOf ex Is PathTooLongException
                ' Malformed path text counts as invalid instead of throwing; other exceptions
                ' still propagate.
                Return False
            End Try
        End Function

    End Class

End Namespace
