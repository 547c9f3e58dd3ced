Imports System.Drawing

''' <summary>
''' Illustration i hjälptexten: embedded PNG plus klickbara områden med normaliserade
''' koordinater (0–1 relativt bildens storlek); omräknas till skärmkoordinater vid rendering.
''' </summary>
Public NotInheritable Class BridgeHelpIllustration

    Public Property ResourceName As String
    ''' <summary>
    ''' Read-only reference; each instance gets its own list, which the catalog fills after
    ''' construction.
    ''' </summary>
    Public ReadOnly Property Hotspots As List(Of RectangleF) = New List(Of RectangleF)()

End Class
