' Finds and records the root folder of the external utility and registers it and two of its
' resource subfolders in the process's LookInFolders list. A root counts only if its last path
' segment is MirobexToolsUtility and UtilityPathPolicy accepts its folder layout. EnsureConfigured
' tries the saved setting, then folders already in LookInFolders, then the fixed default;
' Configure takes a user-selected path. Both add folders without duplicates and save the root only
' when it changed, returning Nothing or False instead of throwing.
Imports System.IO
Imports Topomatic.ApplicationEnvironment

Namespace Deployment

    Friend NotInheritable Class UtilityConfiguration

        Friend Const DefaultUtilityPath As String = "C:\MirobexToolsUtility"
        Private Const RequiredLeafName As String = "MirobexToolsUtility"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each fallback runs only when the previous candidate failed the name check, so a valid
        ''' saved root wins even if LookInFolders points elsewhere.
        ''' </summary>
        Friend Shared Function EnsureConfigured() As String
            Try
                Dim root = UtilityPathPolicy.Resolve(
                    DeploymentSettings.Default.UtilityRoot, Nothing)
                If Not HasLegacyRootName(root) Then root = FindConfiguredLegacyRoot()
                If Not HasLegacyRootName(root) Then root = UtilityPathPolicy.Resolve(Nothing, DefaultUtilityPath)
                ' No candidate qualified, so LookInFolders and the saved setting are left
                ' untouched.
                If Not HasLegacyRootName(root) Then Return Nothing
                AddLookInFolders(root)
                SaveRoot(root)
                Return root
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unlike EnsureConfigured, a rejected path does not fall back to other candidates.
        ''' </summary>
        Friend Shared Function Configure(selectedPath As String) As Boolean
            Try
                Dim root = UtilityPathPolicy.Resolve(selectedPath, Nothing)
                If Not HasLegacyRootName(root) Then Return False
                AddLookInFolders(root)
                SaveRoot(root)
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Shared Function HasLegacyRootName(root As String) As Boolean
            If String.IsNullOrWhiteSpace(root) Then Return False
            Try
                ' Trailing separators are trimmed because GetFileName of
                ' "...\MirobexToolsUtility\" returns an empty string.
                Return String.Equals(Path.GetFileName(root.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)),
                    RequiredLeafName, StringComparison.OrdinalIgnoreCase)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Walks each entry and its parents, so a registered
        ''' "...\MirobexToolsUtility\FileResources\Sample" leads back to the root. The first
        ''' valid match wins, and malformed entries are skipped.
        ''' </summary>
        Private Shared Function FindConfiguredLegacyRoot() As String
            Dim paths = ProcessEnvironment.Current.GetDirectories("LookInFolders")
            If paths Is Nothing Then Return Nothing
            For Each path In paths
                Try
                    Dim current = New DirectoryInfo(path)
                    Do While current IsNot Nothing
                        If String.Equals(current.Name, RequiredLeafName,
                                StringComparison.OrdinalIgnoreCase) AndAlso
                                UtilityPathPolicy.Resolve(current.FullName, Nothing) IsNot Nothing Then
                            Return current.FullName
                        End If
                        current = current.Parent
                    Loop
                Catch
                End Try
            Next
            Return Nothing
        End Function

        Private Shared Sub AddLookInFolders(root As String)
            AddLookInFolder(root)
            AddLookInFolder(Path.Combine(root, "FileResources", "Sample"))
            AddLookInFolder(Path.Combine(root, "FileResources", "SHPForms"))
        End Sub

        Private Shared Sub AddLookInFolder(path As String)
            Dim environment = ProcessEnvironment.Current
            Dim current = environment.GetDirectories("LookInFolders")
            If current Is Nothing OrElse
                Not current.Any(Function(item) PathsEqual(item, path)) Then
                environment.Insert(
                    0, EnvironmentModifier.Prepend, "LookInFolders", path)
            End If
        End Sub

        ''' <summary>
        ''' Compares full paths ignoring case and trailing slashes, so
        ''' "C:\Tools\MirobexToolsUtility\" equals "c:\tools\mirobextoolsutility"; if either path
        ''' cannot be normalized it falls back to a plain case-insensitive comparison.
        ''' </summary>
        Private Shared Function PathsEqual(left As String, right As String) As Boolean
            Try
                Return String.Equals(
                    Path.GetFullPath(left).TrimEnd("\"c, "/"c),
                    Path.GetFullPath(right).TrimEnd("\"c, "/"c),
                    StringComparison.OrdinalIgnoreCase)
            Catch
                Return String.Equals(left, right, StringComparison.OrdinalIgnoreCase)
            End Try
        End Function

        Private Shared Sub SaveRoot(root As String)
            ' The case-insensitive test avoids rewriting settings when only letter case differs.
            If Not String.Equals(DeploymentSettings.Default.UtilityRoot, root,
                StringComparison.OrdinalIgnoreCase) Then
                DeploymentSettings.Default.UtilityRoot = root
                DeploymentSettings.Default.Save()
            End If
        End Sub

    End Class

End Namespace
