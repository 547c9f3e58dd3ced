' Finds where a console can attach to a reference section: the vertical edges of the section's
' outer outline. GetAttachmentFaces walks the first station's outer points and tries both outward
' directions on each vertical edge through BridgeEdgeConsoleProfileFactory.AttachReference. It
' returns the accepted faces, deduplicated by Id and sorted.
Imports System.Globalization

Friend NotInheritable Class BridgeEdgeConsoleAttachmentFace
    Friend Sub New(ByVal rootYValue As Double, ByVal rootZValue As Double,
                   ByVal bottom As Double, ByVal direction As Integer)
        RootY = rootYValue : RootZ = rootZValue : BottomZ = bottom
        OutwardSign = direction
        ' Round-trip formatting gives two faces with equal coordinates and sign equal Ids, which
        ' deduplication and selection by Id rely on.
        Id = String.Join("/", RootY.ToString("R", CultureInfo.InvariantCulture), RootZ.ToString("R", CultureInfo.InvariantCulture),
                         OutwardSign.ToString(CultureInfo.InvariantCulture))
        ' Any direction other than 1 gets the second caption.
        Label = If(direction = 1, "Левая наружная грань", "Правая наружная грань")
    End Sub

    Friend ReadOnly Property Id As String
    Friend ReadOnly Property Label As String
    Friend ReadOnly Property RootY As Double
    Friend ReadOnly Property RootZ As Double
    Friend ReadOnly Property BottomZ As Double
    Friend ReadOnly Property OutwardSign As Integer

    Public Overrides Function ToString() As String
        Return Label
    End Function
End Class

Friend NotInheritable Class BridgeEdgeConsoleAttachmentFaces
    Friend Shared Function GetAttachmentFaces(ByVal reference As BridgeEdgeConsoleReferenceProfile) _
            As IReadOnlyList(Of BridgeEdgeConsoleAttachmentFace)
        Dim result As New List(Of BridgeEdgeConsoleAttachmentFace)()
        ' A missing reference, definition or station list gives an empty list, not an error.
        If reference Is Nothing OrElse reference.Definition Is Nothing OrElse reference.Definition.Stations.Count = 0 Then Return result.AsReadOnly()

        Dim outer As List(Of BridgeCustomBeamPoint) = reference.Definition.Stations(0).Outer
        Dim i As Integer
        For i = 0 To outer.Count - 1
            Dim first As BridgeCustomBeamPoint = outer(i)
            ' Mod wraps the last point back to the first, so the closing edge is checked too.
            Dim second As BridgeCustomBeamPoint = outer((i + 1) Mod outer.Count)
            ' Keeps only vertical edges: the same Y within 1e-8 and a real Z span. For example,
            ' (0.2, 0.1)-(0.2, 0.5) gives a face rooted at Z 0.5 with a bottom of 0.1.
            If Math.Abs(first.Y - second.Y) > 0.00000001 OrElse Math.Abs(first.Z - second.Z) <= 0.00000001 Then Continue For
            For Each direction As Integer In {1, -1}
                Dim face As New BridgeEdgeConsoleAttachmentFace(first.Y, Math.Max(first.Z, second.Z), Math.Min(first.Z, second.Z), direction)
                Try
                    BridgeEdgeConsoleProfileFactory.AttachReference(reference, face.RootY, face.RootZ, direction)
                Catch ex As ArgumentException
                    Continue For
                End Try
                If result.Any(Function(value) value.Id = face.Id) Then Continue For
                result.Add(face)
            Next
        Next
        Return result.OrderBy(Function(value) value.RootY).ThenBy(Function(value) value.RootZ).ThenBy(Function(value) value.OutwardSign).ToList().AsReadOnly()
    End Function
End Class
