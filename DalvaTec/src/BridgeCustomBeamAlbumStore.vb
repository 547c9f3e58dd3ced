' Stores user-defined bridge beams as XML album files and reads them back. The file holds lengths
' in metres in memory and in millimetres in XML. Save checks the draft and the target path, then
' loads or creates the album and inserts or replaces the beam element while keeping attributes and
' children it does not manage. It writes a temporary file, reads it back as a check, and only then
' moves it over the album. ReadDraft, ReadBeam and ReadAlbum share LoadDocument and
' RequireAlbumRoot. Beams that carry CustomGeometry get their section sizes recomputed from that
' geometry, not taken from the stored attributes.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Topomatic.Cad.Foundation

Public NotInheritable Class BridgeCustomBeamAlbumStore
    ''' <summary>
    ''' Divisor and multiplier between in-memory metres and the millimetre numbers written to the
    ''' XML. For example, 12.5 is written as "12500", and "12500" is read back as 12.5.
    ''' </summary>
    Const MillimetresPerMetre As Double = 1000.0R
    ''' <summary>
    ''' Upper limit on document size passed to the XML reader; a larger file fails to load.
    ''' </summary>
    Const MaximumXmlCharacters As Long = 50000000L
    Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' Matches device names such as CON, NUL, COM1 or LPT9, alone or followed by an extension
    ''' ("com1.txt"), in any letter case. These names cannot be used as file or folder names.
    ''' </summary>
    Shared ReadOnly ReservedNames As New Regex("^(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])(\..*)?$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Returns the full path of the album file. The album lives at root\AlbumName\AlbumName.xml.
    ''' Both paths are checked to stay under the root before anything is read or written.
    ''' </summary>
    Public Shared Function Save(root As String, draft As BridgeCustomBeamDraft, overwrite As Boolean) As String
        Dim validDraft = ValidateDraft(draft)
        Dim validRoot = ValidateRoot(root)
        Dim albumDirectory As String = Path.GetFullPath(Path.Combine(validRoot, validDraft.AlbumName))
        EnsureInsideRoot(validRoot, albumDirectory)
        Dim albumPath As String = Path.GetFullPath(Path.Combine(albumDirectory, validDraft.AlbumName & ".xml"))
        EnsureInsideRoot(validRoot, albumPath)
        Dim document As XDocument
        ' An existing file must have a Beams root. Otherwise the call throws and the file is left
        ' untouched.
        If File.Exists(albumPath) Then
            document = LoadDocument(albumPath)
            RequireAlbumRoot(document)
        Else
            document = New XDocument(New XDeclaration("1.0", "utf-8", Nothing), New XElement("Beams"))
        End If

        Dim existing As XElement = FindBeam(document, validDraft.Model)
        ' A duplicate model without overwrite throws before any file or directory is created.
        If existing IsNot Nothing AndAlso Not overwrite Then
            Throw New InvalidOperationException("Балка с такой маркой уже существует в альбоме.")
        End If

        Dim replacement As XElement = CreateBeamElement(validDraft)
        If existing Is Nothing Then
            document.Root.Add(replacement)
        Else
            ' Carries over attributes and child nodes this class does not manage before the swap,
            ' so data from other tools survives an overwrite.
            PreserveUnknownBeamData(existing, replacement)
            existing.ReplaceWith(replacement)
        End If

        Directory.CreateDirectory(albumDirectory)
        ' The temporary file is in the same folder as the album, so Replace and Move stay on one
        ' volume. The dot prefix and GUID keep its name apart from the album and from other saves.
        Dim temporaryPath As String = Path.Combine(albumDirectory, "." & Path.GetFileName(albumPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            WriteDocument(document, temporaryPath)
            ' Reading the written file back through the same parser means the album is never
            ' replaced by content that cannot be loaded again as this draft.
            Dim verification As XDocument = LoadDocument(temporaryPath)
            RequireAlbumRoot(verification)
            ReadDraftCore(verification, validDraft.AlbumName, validDraft.Model)
            If File.Exists(albumPath) Then
                ' Passing Nothing as the backup name means no backup copy of the old album is
                ' kept.
                File.Replace(temporaryPath, albumPath, Nothing)
            Else
                File.Move(temporaryPath, albumPath)
            End If
        Finally
            ' After a successful Replace or Move the temporary file is gone. This only deletes it
            ' when writing or checking threw.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try

        Return albumPath
    End Function

    ''' <summary>
    ''' Takes the album name from the file name without extension, so the draft round-trips through
    ''' Save to the same path layout. Throws if the model is missing or has no CustomGeometry.
    ''' </summary>
    Public Shared Function ReadDraft(xmlPath As String, model As String) As BridgeCustomBeamDraft
        If String.IsNullOrWhiteSpace(xmlPath) Then Throw New ArgumentException("Не указан файл альбома.", NameOf(xmlPath))
        Dim document As XDocument = LoadDocument(xmlPath)
        RequireAlbumRoot(document)
        Return ReadDraftCore(document, Path.GetFileNameWithoutExtension(xmlPath), model)
    End Function

    ''' <summary>
    ''' Returns Nothing when no beam has this exact model. Unlike ReadDraft, it also accepts beams
    ''' without CustomGeometry.
    ''' </summary>
    Public Shared Function ReadBeam(xmlPath As String, model As String) As BeamI
        If String.IsNullOrWhiteSpace(xmlPath) Then Throw New ArgumentException("Не указан файл альбома.", NameOf(xmlPath))
        Dim document As XDocument = LoadDocument(xmlPath)
        RequireAlbumRoot(document)
        Dim beam As XElement = FindBeam(document, model)
        If beam Is Nothing Then Return Nothing
        Return ParseBeam(beam, Path.GetFileNameWithoutExtension(xmlPath))
    End Function

    ''' <summary>
    ''' Parses every Beam child in document order. One bad beam makes the whole call throw instead
    ''' of skipping it.
    ''' </summary>
    Public Shared Function ReadAlbum(xmlPath As String) As List(Of BeamI)
        If String.IsNullOrWhiteSpace(xmlPath) Then Throw New ArgumentException("Не указан файл альбома.", NameOf(xmlPath))
        Dim document As XDocument = LoadDocument(xmlPath)
        RequireAlbumRoot(document)
        Dim albumName As String = Path.GetFileNameWithoutExtension(xmlPath)
        Dim beams As New List(Of BeamI)
        For Each element In document.Root.Elements("Beam")
            beams.Add(ParseBeam(element, albumName))
        Next
        Return beams
    End Function

    ''' <summary>
    ''' Returns a new draft with trimmed names, so the caller's object is never changed.
    ''' ReadDraftCore reuses it, so loaded data passes the same rules as saved data.
    ''' </summary>
    Private Shared Function ValidateDraft(source As BridgeCustomBeamDraft) As BridgeCustomBeamDraft
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        Dim albumName As String = ValidateAlbumName(source.AlbumName)
        Dim model As String = ValidateModelName(source.Model)
        RequireFinitePositive(source.Length, NameOf(source.Length))
        RequireFiniteNonNegative(source.A, NameOf(source.A))
        RequireFiniteNonNegative(source.B, NameOf(source.B))
        ' Supports a and b must leave some span. Length 10 with a 4 and b 6 gives 10 >= 10 and is
        ' rejected.
        If source.A + source.B >= source.Length Then
            Throw New ArgumentException("Сумма участков опирания должна быть меньше длины балки.")
        End If

        ' The returned draft holds the definition as produced by the editor model built from the
        ' given definition and length, not the caller's definition.
        Dim editor As New BridgeCustomBeamEditorModel(source.Definition, source.Length)
        Return New BridgeCustomBeamDraft With {
            .AlbumName = albumName,
            .Model = model,
            .Length = source.Length,
            .A = source.A,
            .B = source.B,
            .Definition = editor.Definition}
    End Function

    ''' <summary>
    ''' Returns the trimmed name. It is used both as a folder name and as a file name, so it must be
    ''' one plain path segment.
    ''' </summary>
    Private Shared Function ValidateAlbumName(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("Не указано имя альбома.", NameOf(value))
        Dim text As String = value.Trim()
        ' Separators and colons are checked explicitly on top of the platform's invalid-character
        ' list. A name like "..\x" or "C:x" can therefore never leave the root folder.
        If text = "." OrElse text = ".." OrElse text.EndsWith(".", StringComparison.Ordinal) OrElse text.EndsWith(" ", StringComparison.Ordinal) OrElse text.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse text.IndexOf("/"c) >= 0 OrElse text.IndexOf("\"c) >= 0 OrElse text.IndexOf(":"c) >= 0 OrElse text.IndexOf(";"c) >= 0 OrElse ReservedNames.IsMatch(text) Then
            Throw New ArgumentException("Имя альбома недопустимо.", NameOf(value))
        End If

        Return text
    End Function

    Private Shared Function ValidateModelName(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("Не указана марка балки.", NameOf(value))
        Dim text As String = value.Trim()
        ' The 255-character limit is applied after trimming. Semicolons and control characters are
        ' refused anywhere in the model.
        If text.Length > 255 OrElse text.IndexOf(";"c) >= 0 OrElse text.Any(Function(character) Char.IsControl(character)) Then
            Throw New ArgumentException("Марка балки недопустима.", NameOf(value))
        End If

        Return text
    End Function

    Private Shared Function ValidateRoot(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("Не указан каталог пользовательских альбомов.", NameOf(value))
        ' Trailing separators are removed so that EnsureInsideRoot can append exactly one.
        Dim full As String = Path.GetFullPath(value).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim rootDirectory As New DirectoryInfo(full)
        ' Refuses a root whose last three folder names match the fixed names here, in any case.
        ' Such a folder is treated as read-only.
        If rootDirectory.Name.Equals("Beams", StringComparison.OrdinalIgnoreCase) AndAlso rootDirectory.Parent IsNot Nothing AndAlso rootDirectory.Parent.Name.Equals("DesignBridge", StringComparison.OrdinalIgnoreCase) AndAlso rootDirectory.Parent.Parent IsNot Nothing AndAlso rootDirectory.Parent.Parent.Name.Equals("TopomaticRobur", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Поставляемый каталог альбомов доступен только для чтения.")
        End If

        Return full
    End Function

    Private Shared Sub EnsureInsideRoot(root As String, candidatePath As String)
        ' Adding the separator stops a sibling folder from passing. With root "C:\Albums",
        ' "C:\AlbumsX\a.xml" fails, while "C:\Albums\A\A.xml" passes. The root itself also fails.
        Dim prefix As String = root & Path.DirectorySeparatorChar
        If Not candidatePath.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Путь альбома выходит за пределы пользовательского каталога.")
        End If
    End Sub

    ''' <summary>
    ''' Section sizes come from the outer contour bounds across all stations. For example, Y from
    ''' -0.6 to 0.9 gives left 600, right 900 and both widths 1500. Attributes this format does not
    ''' derive are written as fixed constants.
    ''' </summary>
    Private Shared Function CreateBeamElement(draft As BridgeCustomBeamDraft) As XElement
        Dim bounds As SectionBounds = GetBounds(draft.Definition)
        ' Volume is written through FormatNumber without millimetre scaling, in the units of the
        ' mesh vertices.
        Dim volume As Double = GetVolume(BridgeCustomBeamGeometry.CreateMesh(draft.Definition, draft.Length))
        Dim width As Double = bounds.MaximumY - bounds.MinimumY
        Return New XElement("Beam",
            New XAttribute("model", draft.Model),
            New XAttribute("fullLenght", FormatMillimetres(draft.Length)),
            New XAttribute("widthTopPlateLeft", FormatMillimetres(Math.Max(0.0R, -bounds.MinimumY))),
            New XAttribute("widthTopPlateRight", FormatMillimetres(Math.Max(0.0R, bounds.MaximumY))),
            New XAttribute("heightTopPlate", "0"),
            New XAttribute("WidthTop", FormatMillimetres(width)),
            New XAttribute("widthBottom", FormatMillimetres(width)),
            New XAttribute("height", FormatMillimetres(bounds.MaximumZ - bounds.MinimumZ)),
            New XAttribute("a", FormatMillimetres(draft.A)),
            New XAttribute("b", FormatMillimetres(draft.B)),
            New XAttribute("verticalOffsetRibZone", "0"),
            New XAttribute("horizontalOffsetRibZone", "0"),
            New XAttribute("deltaRib", "1"),
            New XAttribute("radiusTop", "0"),
            New XAttribute("radiusBottom", "0"),
            New XAttribute("gWidth", "0"),
            New XAttribute("mass", "0"),
            New XAttribute("volume", FormatNumber(volume)),
            New XAttribute("modelTLS", draft.Model),
            CreateGeometryElement(draft.Definition))
    End Function

    Private Shared Sub PreserveUnknownBeamData(existing As XElement, replacement As XElement)
        ' Must list the same names CreateBeamElement writes. A name left out would be copied from
        ' the old beam only when the new element lacks it.
        Dim managedAttributes As New HashSet(Of String)(StringComparer.Ordinal) From {
            "model", "fullLenght", "widthTopPlateLeft", "widthTopPlateRight",
            "heightTopPlate", "WidthTop", "widthBottom", "height", "a", "b",
            "verticalOffsetRibZone", "horizontalOffsetRibZone", "deltaRib",
            "radiusTop", "radiusBottom", "gWidth", "mass", "volume", "modelTLS"}
        For Each attribute In existing.Attributes()
            ' Attributes in a namespace are always candidates for copying, even if their local
            ' name matches a managed one.
            If Not (String.IsNullOrEmpty(attribute.Name.NamespaceName) AndAlso managedAttributes.Contains(attribute.Name.LocalName)) AndAlso replacement.Attribute(attribute.Name) Is Nothing Then
                replacement.Add(New XAttribute(attribute))
            End If
        Next

        ' Iterates a snapshot list of the old children. Every child except CustomGeometry is added
        ' to the replacement, so the new geometry is the only one present.
        For Each node In existing.Nodes().ToList()
            Dim element = TryCast(node, XElement)
            If element Is Nothing OrElse element.Name <> "CustomGeometry" Then replacement.Add(node)
        Next
    End Sub

    Private Shared Function CreateGeometryElement(definition As BridgeCustomBeamDefinition) As XElement
        ' Each station's Outer ring comes first, then zero or more Hole rings. ParseGeometry
        ' expects this layout.
        Dim result As New XElement("CustomGeometry", New XAttribute("version", definition.Version.ToString(Invariant)))
        For Each station In definition.Stations
            Dim stationElement As New XElement("Station", New XAttribute("position", FormatNumber(station.Position)))
            stationElement.Add(CreateRingElement("Outer", station.Outer))
            For Each hole In station.Holes
                stationElement.Add(CreateRingElement("Hole", hole))
            Next

            result.Add(stationElement)
        Next

        Return result
    End Function

    Private Shared Function CreateRingElement(name As String, points As IEnumerable(Of BridgeCustomBeamPoint)) As XElement
        Dim ring As New XElement(name)
        For Each point In points
            ' Coordinates use round-trip formatting without unit scaling, unlike the beam-level
            ' length attributes.
            ring.Add(New XElement("Point", New XAttribute("y", FormatNumber(point.Y)), New XAttribute("z", FormatNumber(point.Z))))
        Next

        Return ring
    End Function

    ''' <summary>
    ''' Model lookup uses the validated, trimmed model. The album name and all values then go
    ''' through ValidateDraft, so a stored beam with a + b &gt;= length fails here too.
    ''' </summary>
    Private Shared Function ReadDraftCore(document As XDocument, albumName As String, model As String) As BridgeCustomBeamDraft
        Dim beam As XElement = FindBeam(document, ValidateModelName(model))
        If beam Is Nothing Then Throw New KeyNotFoundException("Марка балки не найдена в альбоме.")
        Dim geometry As XElement = beam.Element("CustomGeometry")
        If geometry Is Nothing Then Throw New InvalidOperationException("Балка не содержит пользовательскую геометрию.")
        Return ValidateDraft(New BridgeCustomBeamDraft With {
            .AlbumName = ValidateAlbumName(albumName),
            .Model = RequiredAttribute(beam, "model"),
            .Length = ParseMillimetres(beam, "fullLenght"),
            .A = ParseMillimetres(beam, "a"),
            .B = ParseMillimetres(beam, "b"),
            .Definition = ParseGeometry(geometry)})
    End Function

    ''' <summary>
    ''' Two passes: first, lenient reads fill any present attribute and keep BeamI's own defaults
    ''' for missing ones. Then, if CustomGeometry exists, strict parsing overrides length, a, b and
    ''' every size derived from the geometry.
    ''' </summary>
    Private Shared Function ParseBeam(element As XElement, albumName As String) As BeamI
        Dim beam As New BeamI With {.model = RequiredAttribute(element, "model"), .nameAlbum = albumName}
        beam.lenght = ParseMillimetresOptional(element, "fullLenght", beam.lenght)
        beam.widthTopPlateLeft = ParseMillimetresOptional(element, "widthTopPlateLeft", beam.widthTopPlateLeft)
        beam.widthTopPlateRight = ParseMillimetresOptional(element, "widthTopPlateRight", beam.widthTopPlateRight)
        beam.heightTopPlate = ParseMillimetresOptional(element, "heightTopPlate", beam.heightTopPlate)
        beam.WidthTop = ParseMillimetresOptional(element, "WidthTop", beam.WidthTop)
        beam.widthBottom = ParseMillimetresOptional(element, "widthBottom", beam.widthBottom)
        beam.height = ParseMillimetresOptional(element, "height", beam.height)
        beam.a = ParseMillimetresOptional(element, "a", beam.a)
        beam.b = ParseMillimetresOptional(element, "b", beam.b)
        beam.VerticalOffsetRibZone = ParseMillimetresOptional(element, "verticalOffsetRibZone", beam.VerticalOffsetRibZone)
        beam.HorizontalOffsetRibZone = ParseMillimetresOptional(element, "horizontalOffsetRibZone", beam.HorizontalOffsetRibZone)
        ' deltaRib, mass and volume are plain numbers, so they are not divided by 1000.
        beam.DeltaRib = ParseNumberOptional(element, "deltaRib", beam.DeltaRib)
        beam.radiusTop = ParseMillimetresOptional(element, "radiusTop", beam.radiusTop)
        beam.radiusBottom = ParseMillimetresOptional(element, "radiusBottom", beam.radiusBottom)
        beam.gWidth = ParseMillimetresOptional(element, "gWidth", beam.gWidth)
        beam.mass = ParseNumberOptional(element, "mass", beam.mass)
        beam.volume = ParseNumberOptional(element, "volume", beam.volume)
        beam.modelTLS = OptionalAttribute(element, "modelTLS", beam.modelTLS)
        Dim geometry As XElement = element.Element("CustomGeometry")
        If geometry IsNot Nothing Then
            Dim definition As BridgeCustomBeamDefinition = ParseGeometry(geometry)
            ' Strict parsing here rejects missing attributes and non-invariant text that the
            ' lenient pass above accepted.
            beam.lenght = ParseMillimetres(element, "fullLenght")
            beam.a = ParseMillimetres(element, "a")
            beam.b = ParseMillimetres(element, "b")
            RequireFinitePositive(beam.lenght, NameOf(beam.lenght))
            RequireFiniteNonNegative(beam.a, NameOf(beam.a))
            RequireFiniteNonNegative(beam.b, NameOf(beam.b))
            If beam.a + beam.b >= beam.lenght Then
                Throw New InvalidDataException("Сумма участков опирания должна быть меньше длины балки.")
            End If

            Dim editor As New BridgeCustomBeamEditorModel(definition, beam.lenght)
            definition = editor.Definition
            Dim bounds As SectionBounds = GetBounds(definition)
            Dim width As Double = bounds.MaximumY - bounds.MinimumY
            beam.CustomGeometry = definition
            ' Stored size attributes are ignored for geometry beams and rebuilt with the same
            ' bounds formulas as CreateBeamElement. Mass and volume keep the attribute values.
            beam.height = bounds.MaximumZ - bounds.MinimumZ
            beam.heightTopPlate = 0.0R
            beam.widthTopPlateLeft = Math.Max(0.0R, -bounds.MinimumY)
            beam.widthTopPlateRight = Math.Max(0.0R, bounds.MaximumY)
            beam.WidthTop = width
            beam.widthBottom = width
        End If

        Return beam
    End Function

    Private Shared Function ParseGeometry(element As XElement) As BridgeCustomBeamDefinition
        Dim version As Integer
        ' Only version 1 is accepted. A missing, non-integer or other version throws
        ' InvalidDataException.
        If Not Integer.TryParse(RequiredAttribute(element, "version"), NumberStyles.Integer, Invariant, version) OrElse version <> 1 Then
            Throw New InvalidDataException("Версия пользовательской геометрии не поддерживается.")
        End If

        Dim definition As New BridgeCustomBeamDefinition With {.Version = version}
        For Each stationElement In element.Elements("Station")
            Dim station As New BridgeCustomBeamStation With {
                .Position = ParseNumber(RequiredAttribute(stationElement, "position"), "position")}
            Dim outer As XElement = stationElement.Element("Outer")
            ' A station without an Outer ring throws, while Hole rings are optional and may be
            ' absent.
            If outer Is Nothing Then Throw New InvalidDataException("Сечение балки не содержит внешний контур.")
            station.Outer = ParseRing(outer)
            station.Holes = New List(Of List(Of BridgeCustomBeamPoint))()
            For Each hole In stationElement.Elements("Hole")
                station.Holes.Add(ParseRing(hole))
            Next

            definition.Stations.Add(station)
        Next

        ' The parsed definition is returned only after passing through Canonicalize.
        Return BridgeCustomBeamGeometry.Canonicalize(definition)
    End Function

    Private Shared Function ParseRing(element As XElement) As List(Of BridgeCustomBeamPoint)
        Dim ring As New List(Of BridgeCustomBeamPoint)()
        For Each pointElement In element.Elements("Point")
            ring.Add(New BridgeCustomBeamPoint(ParseNumber(RequiredAttribute(pointElement, "y"), "y"), ParseNumber(RequiredAttribute(pointElement, "z"), "z")))
        Next

        Return ring
    End Function

    ''' <summary>
    ''' Extremes of outer-contour coordinates over all stations, in metres.
    ''' </summary>
    Private Structure SectionBounds
        Public MinimumY As Double
        Public MaximumY As Double
        Public MinimumZ As Double
        Public MaximumZ As Double
    End Structure

    Private Shared Function GetBounds(definition As BridgeCustomBeamDefinition) As SectionBounds
        ' Holes are skipped because they lie within the outer contour and cannot widen the bounds.
        ' With no outer points at all, Min and Max would fail, so the code throws first.
        Dim points As List(Of BridgeCustomBeamPoint) = definition.Stations.SelectMany(Function(station) station.Outer).ToList()
        If points.Count = 0 Then Throw New InvalidDataException("Геометрия балки не содержит точек.")
        Return New SectionBounds With {
            .MinimumY = points.Min(Function(point) point.Y),
            .MaximumY = points.Max(Function(point) point.Y),
            .MinimumZ = points.Min(Function(point) point.Z),
            .MaximumZ = points.Max(Function(point) point.Z)}
    End Function

    ''' <summary>
    ''' Sums the signed volumes of tetrahedra spanned by the origin and each triangle, a·(b×c)/6.
    ''' For a closed mesh this is the enclosed volume whatever the origin. Abs makes the result
    ''' independent of triangle winding direction.
    ''' </summary>
    Private Shared Function GetVolume(mesh As BridgeCustomBeamMesh) As Double
        Dim signedVolume As Double = 0.0R
        For Each triangle In mesh.Triangles
            Dim a As Vector3D = mesh.Vertices(triangle.A)
            Dim b As Vector3D = mesh.Vertices(triangle.B)
            Dim c As Vector3D = mesh.Vertices(triangle.C)
            signedVolume += a.X * (b.Y * c.Z - b.Z * c.Y) + a.Y * (b.Z * c.X - b.X * c.Z) + a.Z * (b.X * c.Y - b.Y * c.X)
        Next

        Return Math.Abs(signedVolume / 6.0R)
    End Function

    Private Shared Function FindBeam(document As XDocument, model As String) As XElement
        ' Ordinal, case-sensitive match on model. The first match wins if duplicates exist. Beams
        ' without a model attribute give Nothing and never match a non-null model.
        Return If(document.Root Is Nothing, Nothing, document.Root.Elements("Beam").FirstOrDefault(Function(element) String.Equals(OptionalAttribute(element, "model", Nothing), model, StringComparison.Ordinal)))
    End Function

    Private Shared Sub RequireAlbumRoot(document As XDocument)
        ' Also accepts documents whose root is named Beams but which have no Beam children, for
        ' example a freshly created album.
        If document Is Nothing OrElse document.Root Is Nothing OrElse document.Root.Name <> "Beams" Then
            Throw New InvalidDataException("Файл не является альбомом балок.")
        End If
    End Sub

    Private Shared Function LoadDocument(path As String) As XDocument
        ' DTDs are refused, no external resolver is used, and no characters may come from entity
        ' expansion.
        Dim settings As New XmlReaderSettings With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing,
            .MaxCharactersInDocument = MaximumXmlCharacters,
            .MaxCharactersFromEntities = 0L}
        Using reader As XmlReader = XmlReader.Create(path, settings)
            ' PreserveWhitespace keeps the existing layout, so rewriting an album changes
            ' formatting as little as possible.
            Return XDocument.Load(reader, LoadOptions.PreserveWhitespace)
        End Using
    End Function

    Private Shared Sub WriteDocument(document As XDocument, path As String)
        Dim settings As New XmlWriterSettings With {
            .Encoding = New UTF8Encoding(False),
            .Indent = True,
            .NewLineChars = Environment.NewLine,
            .NewLineHandling = NewLineHandling.Replace,
            .OmitXmlDeclaration = False}
        Using writer As XmlWriter = XmlWriter.Create(path, settings)
            document.Save(writer)
        End Using
    End Sub

    Private Shared Function RequiredAttribute(element As XElement, name As String) As String
        Dim attribute As XAttribute = element.Attribute(name)
        ' Treats an empty or whitespace value the same as a missing attribute.
        If attribute Is Nothing OrElse String.IsNullOrWhiteSpace(attribute.Value) Then Throw New InvalidDataException("Отсутствует обязательный атрибут " & name & ".")
        Return attribute.Value
    End Function

    Private Shared Function OptionalAttribute(element As XElement, name As String, defaultValue As String) As String
        Dim attribute As XAttribute = element.Attribute(name)
        ' An attribute present with an empty value returns the empty string, not the default.
        Return If(attribute Is Nothing, defaultValue, attribute.Value)
    End Function

    Private Shared Function ParseMillimetres(element As XElement, name As String) As Double
        Return ParseNumber(RequiredAttribute(element, name), name) / MillimetresPerMetre
    End Function

    Private Shared Function ParseMillimetresOptional(element As XElement, name As String, defaultValue As Double) As Double
        Dim attribute As XAttribute = element.Attribute(name)
        ' Only a missing attribute yields the default. A present value goes through the lenient
        ' parser and is then divided by 1000.
        Return If(attribute Is Nothing, defaultValue, ParseLegacyNumber(attribute.Value, name) / MillimetresPerMetre)
    End Function

    Private Shared Function ParseNumberOptional(element As XElement, name As String, defaultValue As Double) As Double
        Dim attribute As XAttribute = element.Attribute(name)
        Return If(attribute Is Nothing, defaultValue, ParseLegacyNumber(attribute.Value, name))
    End Function

    Private Shared Function ParseLegacyNumber(value As String, name As String) As Double
        Dim result As Double
        Try
            ' Val reads the leading numeric part in invariant form and ignores what follows. So
            ' "12.5mm" gives 12.5 and non-numeric text gives 0 instead of an error.
            result = Val(value)
        Catch ex As Exception
            Throw New InvalidDataException("Атрибут " & name & " содержит некорректное число.", ex)
        End Try

        If Not IsFinite(result) Then Throw New InvalidDataException("Атрибут " & name & " содержит некорректное число.")
        Return result
    End Function

    Private Shared Function ParseNumber(value As String, name As String) As Double
        Dim result As Double
        ' Invariant Float style rejects "1,5" and thousands separators. "NaN" or "Infinity" parse
        ' but are then rejected by IsFinite.
        If Not Double.TryParse(value, NumberStyles.Float, Invariant, result) OrElse Not IsFinite(result) Then
            Throw New InvalidDataException("Атрибут " & name & " содержит некорректное число.")
        End If

        Return result
    End Function

    Private Shared Function FormatMillimetres(value As Double) As String
        Return FormatNumber(value * MillimetresPerMetre)
    End Function

    Private Shared Function FormatNumber(value As Double) As String
        ' Round-trip format, so ParseNumber gets back exactly the same Double that was written.
        Return value.ToString("R", Invariant)
    End Function

    Private Shared Sub RequireFinitePositive(value As Double, name As String)
        ' Zero counts as invalid here, unlike RequireFiniteNonNegative.
        If Not IsFinite(value) OrElse value <= 0.0R Then Throw New ArgumentOutOfRangeException(name)
    End Sub

    Private Shared Sub RequireFiniteNonNegative(value As Double, name As String)
        If Not IsFinite(value) OrElse value < 0.0R Then Throw New ArgumentOutOfRangeException(name)
    End Sub

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
