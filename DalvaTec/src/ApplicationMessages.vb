Imports System.IO

''' <summary>
''' Where the plug-in's shared files live and where its messages go.
''' </summary>
Public NotInheritable Class ApplicationMessages

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Folder of the bridge design files (BridgeHelp.xml, Structures.ico): the DesignBridge folder
    ''' of the tools utility root, which is the saved root when it is valid and
    ''' C:\MirobexToolsUtility otherwise. It never throws, since the help service reads it while
    ''' its type is being initialised.
    ''' </summary>
    Public Shared ReadOnly Property QuavatraFilesPath As String
        Get
            Dim root As String = Nothing
            Try
                root = Deployment.UtilityPathPolicy.Resolve(Deployment.DeploymentSettings.Default.UtilityRoot,
                                                            Deployment.UtilityConfiguration.DefaultUtilityPath)
            Catch ex As Exception
                root = Nothing
            End Try
            If String.IsNullOrWhiteSpace(root) Then root = Deployment.UtilityConfiguration.DefaultUtilityPath
            Return Path.Combine(root, "TopomaticRobur", "DesignBridge")
        End Get
    End Property

    ''' <summary>The message console the plug-in writes to.</summary>
    Public Shared ReadOnly Property ControlConsoleWindow As Global.DalvaTec.ControlConsoleWindow
        Get
            Return Global.DalvaTec.ControlConsoleWindow.Instance
        End Get
    End Property

End Class
