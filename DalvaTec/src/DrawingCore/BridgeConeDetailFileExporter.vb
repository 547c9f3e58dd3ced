' Writes a finished cone-detail tab to disk as SVG, CSV or DWG. For SVG, a validated clone of the
' page is rendered to text and parsed back as XML. The text is written only if its root is svg and
' it holds at least one path element. CSV text must be non-empty and is written with a byte-order
' mark, while SVG is written without one. Both text formats go through WriteTextAtomic, which
' writes a uniquely named temporary file beside the target and then swaps it in. DWG export and
' the two CSV builders are passed straight to other classes.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text

Namespace DrawingCore

    ''' <summary>
    ''' Безопасный экспорт готовой вкладки детализации конуса.
    ''' Файлы записываются на диск атомарной заменой. CSV остаётся UTF-8 с BOM, чтобы корректно открываться в Excel.
    ''' </summary>
    Public NotInheritable Class BridgeConeDetailFileExporter

        ''' <summary>
        ''' Private constructor: every member is Shared, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Lets callers check before offering DWG export; ExportDwg itself does not consult this
        ''' flag.
        ''' </summary>
        Public Shared ReadOnly Property IsDwgAvailable As Boolean
            Get
                Return WorkingDrawingDwgExporter.IsAvailable
            End Get
        End Property

        ''' <summary>
        ''' Each invalid file-name character or control character becomes an underscore, and Nothing
        ''' is treated as empty, so "Конус 1/2." becomes "Конус 1_2".
        ''' </summary>
        Public Shared Function SuggestedBaseName(value As String) As String
            Dim invalid As New HashSet(Of Char)(Path.GetInvalidFileNameChars())
            Dim builder As New StringBuilder()
            For Each character As Char In If(value, String.Empty)
                If invalid.Contains(character) OrElse Char.IsControl(character) Then
                    builder.Append("_"c)
                Else
                    builder.Append(character)
                End If
            Next
            ' Surrounding whitespace and then trailing dots are removed, because Windows drops
            ' trailing dots from file names.
            Dim result As String = builder.ToString().Trim().TrimEnd("."c)
            ' Input made only of spaces, dots or nothing ends up empty here and gets the fixed
            ' default name.
            If String.IsNullOrWhiteSpace(result) Then
                result = "bridge-cone-detail"
            End If
            Return result
        End Function

        Public Shared Sub ExportSvg(path As String, page As SheetDocument)
            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            Dim svg As String
            ' Rendering works on a validated clone rather than the caller's page; the clone and
            ' the renderer are both disposed before any file is touched. The "0.###" format keeps
            ' coordinates to at most three decimals.
            Using validated As SheetDocument = BridgeConeDetailPageValidator.CloneValidated(page)
                Using renderer As New CubeSheetRenderer()
                    svg = renderer.SerializeSvg(validated, "MIROBEX bridge cone detail", "0.###")
                End Using
            End Using

            ' The parse is only a check: LoadXml throws on malformed text. The original svg
            ' string, not a re-serialized document, is what gets written.
            Dim document As New Xml.XmlDocument() With {.PreserveWhitespace = True}
            document.LoadXml(svg)
            If document.DocumentElement Is Nothing OrElse document.DocumentElement.LocalName <> "svg" _
                OrElse Not document.GetElementsByTagName("path").Cast(Of Xml.XmlNode)().Any() Then
                Throw New InvalidDataException("SVG-лист не содержит проверенной векторной геометрии.")
            End If

            WriteTextAtomic(path, svg, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
        End Sub

        Public Shared Sub ExportCsv(path As String, csv As String)
            If csv Is Nothing Then
                Throw New ArgumentNullException(NameOf(csv))
            End If
            ' Only a zero-length string is rejected; whitespace-only CSV text passes.
            If csv.Length = 0 Then
                Throw New InvalidDataException("Ведомость CSV пуста.")
            End If
            WriteTextAtomic(path, csv, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True))
        End Sub

        Public Shared Sub ExportDwg(path As String, pages As IReadOnlyList(Of SheetDocument))
            WorkingDrawingDwgExporter.ExportPages(path, pages)
        End Sub

        Public Shared Function StairCsv(stair As BridgeConeStairGeometryResult) As String
            Return BridgeConeStairQuantities.CreateCsv(stair)
        End Function

        Public Shared Function ConeCsv(cone As BridgeConeDesignGeometryResult) As String
            Return BridgeConeDetailRenderer.CreateCsv(cone)
        End Function

        ''' <summary>
        ''' The temporary file sits in the target's own directory so that Replace or Move stays on
        ''' one volume. For example, "sheet.svg" gives "sheet.&lt;32 hex&gt;.tmp.svg". The Finally
        ''' block removes any leftover temporary file when a step fails; after success it no longer
        ''' exists.
        ''' </summary>
        Private Shared Sub WriteTextAtomic(filePath As String, value As String, encoding As Encoding)
            If String.IsNullOrWhiteSpace(filePath) Then
                ' The parameter name "path" matches the public Export methods that call this
                ' helper.
                Throw New ArgumentException("Не указан путь экспорта.", "path")
            End If
            ' A relative path is resolved against the current directory, and the directory must
            ' already exist, because it is never created.
            Dim target As String = Path.GetFullPath(filePath)
            Dim directoryName As String = Path.GetDirectoryName(target)
            If String.IsNullOrEmpty(directoryName) OrElse Not Directory.Exists(directoryName) Then
                Throw New DirectoryNotFoundException("Каталог экспорта не найден.")
            End If
            Dim temporary As String = Path.Combine(directoryName,
                Path.GetFileNameWithoutExtension(target) & "." & Guid.NewGuid().ToString("N") & ".tmp" & Path.GetExtension(target))
            Try
                File.WriteAllText(temporary, value, encoding)
                ' A missing or empty temporary file stops the export before the existing target is
                ' replaced.
                If Not File.Exists(temporary) OrElse New FileInfo(temporary).Length = 0L Then
                    Throw New IOException("Не удалось записать временный файл экспорта.")
                End If
                If File.Exists(target) Then
                    ' An existing target is swapped in place without keeping a backup; a new
                    ' target is simply moved into place.
                    File.Replace(temporary, target, Nothing, ignoreMetadataErrors:=True)
                Else
                    File.Move(temporary, target)
                End If
            Finally
                If File.Exists(temporary) Then
                    File.Delete(temporary)
                End If
            End Try
        End Sub

    End Class

End Namespace
