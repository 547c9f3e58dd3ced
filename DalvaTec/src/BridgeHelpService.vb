' Loads a tree of help topics from BridgeHelp.xml once per process and opens the help form over
' it. Initialize guards LoadHelpFromXml so that the file is parsed at most once, and OpenHelp and
' ShowTopicInfo both call Initialize first, so callers need no setup order. The expected layout is
' a root element whose first BridgeTopic child is a container for top-level BridgeTopic elements,
' each of which may nest further BridgeTopic elements.
Option Compare Text

Imports System.IO
Imports System.Xml
Imports Topomatic.Alg.Runtime

''' <summary>
''' Singleton service for Bridge Help system
''' </summary>
Public NotInheritable Class BridgeHelpService
    ''' <summary>
    ''' Created on first use of the class, so the XML path is fixed from QuavatraFilesPath at that
    ''' time.
    ''' </summary>
    Private Shared ReadOnly _instance As BridgeHelpService = New BridgeHelpService()
    Private ReadOnly _xmlPath As String
    Private _initialized As Boolean = False
    Private _roots As List(Of BridgeHelpTopic)

    ''' <summary>
    ''' Gets the singleton instance
    ''' </summary>
    Public Shared ReadOnly Property Instance As BridgeHelpService
        Get
            Return _instance
        End Get
    End Property

    ' Private constructor for singleton
    Private Sub New()
        _xmlPath = Path.Combine(ApplicationMessages.QuavatraFilesPath, "BridgeHelp.xml")
    End Sub

    ''' <summary>
    ''' Initializes the service and loads help content
    ''' </summary>
    Public Sub Initialize()
        ' The flag is set even when loading produced an empty list, so a missing or unreadable
        ' file is not retried during the process.
        If _initialized Then Return

        ' Load help topics from XML
        LoadHelpFromXml()


        _initialized = True
    End Sub

    ''' <summary>
    ''' Loads help structure from the XML configuration file
    ''' </summary>
    Private Sub LoadHelpFromXml()
        If String.IsNullOrEmpty(_xmlPath) OrElse Not File.Exists(_xmlPath) Then
            _roots = New List(Of BridgeHelpTopic)()
            Return
        End If

        ' Any load or parse error falls to the Catch and leaves an empty list, so the form opens
        ' with no topics.
        Try
            Dim doc As New XmlDocument()
            doc.Load(_xmlPath)

            ' The BridgeTopic container is directly under the root
            Dim bridgeTopicNode As XmlNode = doc.DocumentElement.SelectSingleNode("BridgeTopic")
            If bridgeTopicNode Is Nothing Then
                _roots = New List(Of BridgeHelpTopic)()
                Return
            End If

            ' Get all top-level BridgeTopic nodes
            Dim topicNodes As XmlNodeList = bridgeTopicNode.SelectNodes("BridgeTopic")
            If topicNodes Is Nothing OrElse topicNodes.Count = 0 Then
                _roots = New List(Of BridgeHelpTopic)()
                Return
            End If

            ' For each top-level topic, build its node and children
            _roots = New List(Of BridgeHelpTopic)()
            For Each topicNode As XmlNode In topicNodes
                Dim t_bridgeTopic As BridgeHelpTopic = GetBridgeHelpTopic(topicNode)
                _roots.Add(t_bridgeTopic)
            Next

        Catch ex As Exception
            ' Ignore XML loading errors
            _roots = New List(Of BridgeHelpTopic)()
        End Try
    End Sub

    ''' <summary>
    ''' Recursively converts one BridgeTopic element into a topic from its ID, Title and
    ''' TargetWindowId attributes, the Name of an Icon child and the text of a Text child. For
    ''' example, an element with ID "a" that holds one nested BridgeTopic with ID "b" yields topic
    ''' a, whose Children contains b, and whose TargetId is "" if TargetWindowId is absent.
    ''' </summary>
    Private Function GetBridgeHelpTopic(ByVal t_xmlNode As XmlNode) As BridgeHelpTopic

        If t_xmlNode Is Nothing Then Return Nothing
        If t_xmlNode.NodeType = XmlNodeType.Comment Then Return Nothing

        Dim id As String = GetAttribute(t_xmlNode, "ID")
        Dim title As String = GetAttribute(t_xmlNode, "Title")
        Dim target As String = GetAttribute(t_xmlNode, "TargetWindowId")

        Dim t_BridgeHelpTopic As New BridgeHelpTopic With {.Id = id, .Title = title, .TargetId = target}

        Dim t_ImageNode As XmlNode = t_xmlNode.SelectSingleNode("Icon")
        If t_ImageNode IsNot Nothing Then

            t_BridgeHelpTopic.IconName = GetAttribute(t_ImageNode, "Name")

        End If

        Dim t_TxtNode As XmlNode = t_xmlNode.SelectSingleNode("Text")
        If (t_TxtNode IsNot Nothing) AndAlso (t_TxtNode.InnerText IsNot Nothing) Then

            t_BridgeHelpTopic.Text = t_TxtNode.InnerText.ToString()

        End If


        ' Only direct BridgeTopic children are read here; deeper levels come from the recursive
        ' call.
        Dim t_ChildTree As XmlNodeList = t_xmlNode.SelectNodes("BridgeTopic")
        If (t_ChildTree Is Nothing) OrElse (t_ChildTree.Count = 0) Then
            Return t_BridgeHelpTopic
        End If

        For Each c As XmlNode In t_ChildTree

            Dim ch = GetBridgeHelpTopic(c)
            If (ch IsNot Nothing) Then

                t_BridgeHelpTopic.Children.Add(ch)

            End If

        Next

        Return t_BridgeHelpTopic

    End Function


    ''' <summary>
    ''' Gets an attribute from an XmlNode
    ''' </summary>
    Private Function GetAttribute(ByVal node As XmlNode, ByVal attributeName As String) As String
        ' Returns an empty string instead of Nothing, so Id, Title and TargetId are never Nothing.
        If node Is Nothing OrElse node.Attributes Is Nothing Then Return ""
        Dim attr As XmlAttribute = node.Attributes(attributeName)
        Return If(attr Is Nothing, "", attr.Value)
    End Function


    ''' <summary>
    ''' Opens the help content
    ''' </summary>
    Public Sub OpenHelp()

        Initialize()
        ' The host process window becomes the owner of the modeless form shown below.
        Dim owner As IntPtr = HostProcess.Instance.Handle

        Dim hostForm As New BridgeHelpForm(_roots)

        Dim cls As New Topomatic.Alg.Runtime.Forms.TopomaticEscapeCloser(hostForm)

        hostForm.Show(New Topomatic.Alg.Runtime.Forms.WindowsForms.TopomaticHostWindow(owner))

    End Sub

    ''' <summary>
    ''' Shows information about the selected topic
    ''' </summary>
    Public Sub ShowTopicInfo(ByVal topicId As String)
        ' A null or empty id writes nothing.
        If String.IsNullOrEmpty(topicId) Then Return

        Initialize()

        ' The message is a header naming the topic id, followed by two line breaks; no topic
        ' lookup is done.
        Dim topicInfo As String = $"מידע על {topicId}:" & vbCrLf & vbCrLf
        ApplicationMessages.ControlConsoleWindow.Instance.WriteText(topicInfo, System.Windows.Media.Colors.Black)

    End Sub


End Class
