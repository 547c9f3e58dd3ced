' Holds four title text fields as immutable strings. Each field may be empty or whitespace, but it
' may not be Nothing and may be at most 200 characters long, as checked by
' CubeDrawingStyle.ValidateText. SemanticallyEquals compares all four fields so that
' CubeDrawingSession can ignore edits that change no text.
Namespace DrawingCore
Public NotInheritable Class CubeDrawingTitleFields
    Public Sub New(
        Optional designation As String = "IB.DC.0001",
        Optional drawingName As String = "",
        Optional material As String = "Материал не задан",
        Optional organization As String = "MIROBEX")

        CubeDrawingStyle.ValidateText(designation, 200, NameOf(designation), allowEmpty:=True)
        ' The empty default is accepted only because allowEmpty is True here.
        CubeDrawingStyle.ValidateText(drawingName, 200, NameOf(drawingName), allowEmpty:=True)
        CubeDrawingStyle.ValidateText(material, 200, NameOf(material), allowEmpty:=True)
        CubeDrawingStyle.ValidateText(organization, 200, NameOf(organization), allowEmpty:=True)

        Me.Designation = designation
        Me.DrawingName = drawingName
        Me.Material = material
        Me.Organization = organization
    End Sub

    Public ReadOnly Property Designation As String
    Public ReadOnly Property DrawingName As String
    Public ReadOnly Property Material As String
    Public ReadOnly Property Organization As String

    Public Function SemanticallyEquals(other As CubeDrawingTitleFields) As Boolean
        Return other IsNot Nothing AndAlso
            Designation = other.Designation AndAlso
            DrawingName = other.DrawingName AndAlso
            Material = other.Material AndAlso
            Organization = other.Organization
    End Function
End Class
End Namespace
