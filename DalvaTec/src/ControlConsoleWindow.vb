Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Handles control console window functionality for Topomatic
''' </summary>
Public NotInheritable Class ControlConsoleWindow

#Region "   Text Blocks Hook"

    Public Delegate Sub delLinkEvent(ByVal t_paramString As String)
    ''' <summary>
    ''' Shared, so handlers subscribe on the type and stay attached for the process lifetime.
    ''' </summary>
    Public Shared Event OnLinkClicked As delLinkEvent

#End Region

    ''' <summary>
    ''' Single instance, created eagerly. The private constructor blocks any other.
    ''' </summary>
    Private Shared m_controlConsoleWindow As ControlConsoleWindow = New ControlConsoleWindow

    Private Sub New()
    End Sub
    Public Shared ReadOnly Property Instance() As ControlConsoleWindow
        Get
            Return m_controlConsoleWindow
        End Get
    End Property

    ''' <summary>
    ''' Writes the text to the host's console, which is the process console.
    ''' </summary>
    Public Sub WriteText(ByVal text As String, ByVal color As System.Windows.Media.Color)
        Console.WriteLine(text)
    End Sub

End Class
