' Builds a catalog of beam albums from a stock root and a user root, reads album XML through a
' per-run cache, and checks or captures the beam grid against that catalog. Discover scans each
' root's subfolders, finds one XML per folder, and lets a user album replace a stock album with
' the same case-insensitive name. The validator and the snapshot both check column span numbers
' first and then resolve each cell's album name to an XML path through a caller-supplied resolver.
' Each creates its own BridgeCustomBeamAlbumCache, so an album file is parsed at most once per
' call. The validator reports the first error as a string, while Capture throws
' BuildStageException and returns deep copies of the chosen beams keyed by span and row.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

''' <summary>Запись каталога стокового или пользовательского альбома балок.</summary>
Public NotInheritable Class BridgeCustomBeamAlbumCatalogEntry
    ''' <summary>Имя альбома.</summary>
    Public Property AlbumName As String

    ''' <summary>Полный путь к XML-файлу альбома.</summary>
    Public Property XmlPath As String

    ''' <summary>Признак альбома из пользовательского каталога.</summary>
    Public Property IsUser As Boolean
End Class

''' <summary>Находит альбомы стоковой и пользовательской библиотек балок.</summary>
Public NotInheritable Class BridgeCustomBeamAlbumCatalog
    ''' <summary>
    ''' Only shared members are used, so instances are blocked.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Путь к пользовательской библиотеке альбомов балок.</summary>
    Public Shared ReadOnly Property DefaultUserRoot As String
        Get
            ' Resolves under the current user's local application data folder, so each Windows
            ' user has a separate library.
            Return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Mirobex",
                "DesignBridge",
                "Beams")
        End Get
    End Property

    ''' <summary>Собирает каталог стоковых и пользовательских альбомов.</summary>
    ''' <param name="stockRoot">Путь к стоковой библиотеке альбомов.</param>
    ''' <param name="userRoot">Путь к пользовательской библиотеке альбомов.</param>
    ''' <returns>Альбомы стоковой библиотеки и альбомы пользователя.</returns>
    Public Shared Function Discover(stockRoot As String,
                                    userRoot As String) As List(Of BridgeCustomBeamAlbumCatalogEntry)
        ' Keyed by album name, ignoring case, so "Beams" and "BEAMS" in different roots count as
        ' the same album.
        Dim entries As New Dictionary(Of String, BridgeCustomBeamAlbumCatalogEntry)(System.StringComparer.OrdinalIgnoreCase)

        ' Stock is scanned before user on purpose: AddRoot lets user entries overwrite, so a user
        ' album shadows a stock album of the same name.
        AddRoot(entries, stockRoot, False)
        AddRoot(entries, userRoot, True)

        ' Output order is by album name, ignoring case, whatever order the folders were scanned
        ' in.
        Return entries.Values.
            OrderBy(Function(entry) entry.AlbumName, System.StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' A missing or blank root is silently skipped, so Discover still returns the other root's
    ''' albums, or an empty list.
    ''' </summary>
    Private Shared Sub AddRoot(target As Dictionary(Of String, BridgeCustomBeamAlbumCatalogEntry),
                               root As String,
                               isUser As Boolean)
        If String.IsNullOrWhiteSpace(root) OrElse Not Directory.Exists(root) Then
            Return
        End If

        ' Folders are visited in sorted path order, so when two stock folders share a name
        ' ignoring case, the first in that order wins.
        For Each albumDirectory In Directory.GetDirectories(root).
            OrderBy(Function(path) path, System.StringComparer.OrdinalIgnoreCase)

            Dim albumName = New DirectoryInfo(albumDirectory).Name
            Dim xmlPath = ResolveXml(albumDirectory, albumName)
            ' A folder with no usable XML is left out of the catalog instead of causing an error.
            If xmlPath Is Nothing Then
                Continue For
            End If

            ' User entries always replace; stock entries only fill names not yet present. Example:
            ' stock "T12" then user "t12" gives one entry with IsUser True and the user XML path.
            If isUser OrElse Not target.ContainsKey(albumName) Then
                target(albumName) = New BridgeCustomBeamAlbumCatalogEntry With {
                    .AlbumName = albumName,
                    .XmlPath = xmlPath,
                    .IsUser = isUser
                }
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prefers "&lt;folder name&gt;.xml"; otherwise accepts the folder only when it holds exactly
    ''' one XML file. Zero or several candidates give Nothing.
    ''' </summary>
    Private Shared Function ResolveXml(albumDirectory As String, albumName As String) As String
        Dim namedXml = Path.Combine(albumDirectory, albumName & ".xml")
        If File.Exists(namedXml) Then
            Return namedXml
        End If

        Dim xmlFiles = Directory.GetFiles(albumDirectory, "*.xml")
        If xmlFiles.Length = 1 Then
            Return xmlFiles(0)
        End If

        Return Nothing
    End Function
End Class

''' <summary>Кэширует чтение альбомов во время проверки сборки.</summary>
Public Class BridgeCustomBeamAlbumCache
    ''' <summary>
    ''' Keys are full paths compared without case, so relative and absolute spellings of one file
    ''' share an entry.
    ''' </summary>
    Private ReadOnly _entries As New Dictionary(Of String, CacheEntry)(System.StringComparer.OrdinalIgnoreCase)

    ''' <summary>Читает альбом один раз и запоминает результат или ошибку чтения.</summary>
    ''' <param name="xmlPath">Путь к XML-файлу альбома.</param>
    ''' <returns>Балки из XML-файла альбома.</returns>
    Public Function ReadAlbum(xmlPath As String) As List(Of BeamI)
        If String.IsNullOrWhiteSpace(xmlPath) Then
            Throw New ArgumentException("Не указан XML-файл альбома.", NameOf(xmlPath))
        End If

        ' Normalising to a full path is what lets different spellings of the same file hit one
        ' cache entry, and the normalised path is also what gets read.
        Dim key = Path.GetFullPath(xmlPath)
        Dim entry As CacheEntry = Nothing
        If Not _entries.TryGetValue(key, entry) Then
            entry = New CacheEntry()
            ' A failed read is cached too, so later calls for the same file throw the same
            ' exception without reading the file again.
            Try
                entry.Beams = BridgeCustomBeamAlbumStore.ReadAlbum(key)
            Catch ex As Exception
                entry.ErrorValue = ex
            End Try
            _entries.Add(key, entry)
        End If

        If entry.ErrorValue IsNot Nothing Then
            ' Throwing the stored exception makes a cached failure look like a fresh one to
            ' callers.
            Throw entry.ErrorValue
        End If
        Return entry.Beams
    End Function

    ''' <summary>Очищает кэш.</summary>
    Public Sub Clear()
        _entries.Clear()
    End Sub

    Private NotInheritable Class CacheEntry
        ''' <summary>
        ''' Exactly one of Beams or ErrorValue is set after the first read attempt.
        ''' </summary>
        Public Beams As List(Of BeamI)
        Public ErrorValue As Exception
    End Class
End Class

''' <summary>Проверяет, что все ячейки балочной сетки указывают альбом и марку, существующую в этом альбоме.</summary>
Public NotInheritable Class BridgeBeamAlbumSelectionValidator
    Private Sub New()
    End Sub

    ''' <summary>Проверяет все ячейки альбома и марки.</summary>
    ''' <returns>Сообщение о первой ошибке или <c>Nothing</c> при успешной проверке.</returns>
    Public Shared Function Validate(grid As DataGridView,
                                    resolver As Func(Of String, String)) As String
        ' Returns an error string instead of throwing, so the caller can show it directly.
        If grid Is Nothing Then
            Return "Таблица марок балок недоступна."
        End If

        If resolver Is Nothing Then
            Return "Каталог альбомов балок недоступен."
        End If

        ' Span numbers are checked before any cell, so a bad column tag is reported ahead of cell
        ' errors.
        Dim spanError = ValidateSpanIdentifiers(grid)
        If Not String.IsNullOrEmpty(spanError) Then
            Return spanError
        End If

        ' A fresh cache per call means album files are re-read on each validation, but only once
        ' within it.
        Dim cache As New BridgeCustomBeamAlbumCache()
        Dim hasCell = False
        For Each row As DataGridViewRow In grid.Rows
            If row.IsNewRow Then
                Continue For
            End If

            ' Only combo-box cells are checked; other cell types are skipped and do not count
            ' toward hasCell.
            For Each cell As DataGridViewCell In row.Cells
                Dim editor = TryCast(cell, DataGridViewComboBoxCell)
                If editor Is Nothing Then
                    Continue For
                End If

                hasCell = True
                ' Clears the previous error mark on each cell it visits, before checking that cell
                ' again.
                editor.ErrorText = String.Empty

                ' Convert.ToString turns a Nothing value into an empty string, so an unset cell
                ' fails as an empty mark.
                Dim macro As String = Convert.ToString(editor.Value).Trim()
                If macro.Length = 0 Then
                    Return Fail(grid, editor, "Выберите марку балки для каждого ряда и пролёта.")
                End If

                ' The album name travels in the cell's Tag as the first element of a string array.
                Dim payload = TryCast(editor.Tag, String())
                If payload Is Nothing OrElse payload.Length = 0 OrElse String.IsNullOrWhiteSpace(payload(0)) Then
                    Return Fail(grid, editor, "Для выбранной марки не указан альбом.")
                End If

                Dim xmlPath As String
                Try
                    xmlPath = resolver(payload(0))
                Catch ex As Exception
                    Return Fail(grid, editor, "Не удалось найти альбом «" & payload(0) & "»: " & ex.Message)
                End Try

                If String.IsNullOrWhiteSpace(xmlPath) OrElse Not File.Exists(xmlPath) Then
                    Return Fail(grid, editor, "Не найден XML-файл альбома «" & payload(0) & "».")
                End If

                Try
                    ' Mark matching is ordinal and case-sensitive, unlike album name lookup, which
                    ' depends on the resolver.
                    If Not cache.ReadAlbum(xmlPath).Any(Function(beam) String.Equals(beam.model, macro, System.StringComparison.Ordinal)) Then
                        Return Fail(grid, editor, "Марка «" & macro & "» отсутствует в альбоме «" & payload(0) & "».")
                    End If
                Catch ex As Exception
                    Return Fail(grid, editor, "Не удалось прочитать альбом «" & payload(0) & "»: " & ex.Message)
                End Try
            Next
        Next

        ' A grid with rows but no combo-box cells, or only the new-row placeholder, is reported as
        ' empty.
        If Not hasCell Then
            Return "Таблица марок балок пуста."
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Column Tags must be Integers that form a set of unique numbers from 1 to ColumnCount.
    ''' Example: with three columns, tags 2,1,3 pass; 1,1,3 fail at the second column; 1,2,4 fail at
    ''' the third.
    ''' </summary>
    Friend Shared Function ValidateSpanIdentifiers(grid As DataGridView) As String
        If grid Is Nothing Then
            Return "Таблица марок балок недоступна."
        End If

        If grid.ColumnCount = 0 Then
            Return "Таблица марок балок не содержит пролётов."
        End If

        Dim spans As New HashSet(Of Integer)()
        For columnIndex = 0 To grid.ColumnCount - 1
            Dim tag As Object = grid.Columns(columnIndex).Tag
            If Not TypeOf tag Is Integer Then
                Return FailColumn(grid, columnIndex, "Не задан номер пролёта для столбца " & (columnIndex + 1) & ".")
            End If

            Dim spanNumber = CInt(tag)
            ' spans.Add returns False on a repeat, so a duplicate number is caught at its second
            ' column.
            If spanNumber < 1 OrElse spanNumber > grid.ColumnCount OrElse Not spans.Add(spanNumber) Then
                Return FailColumn(grid, columnIndex, "Номера пролётов должны быть уникальными значениями от 1 до " & grid.ColumnCount & ".")
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function FailColumn(grid As DataGridView, columnIndex As Integer, message As String) As String
        ' Points to the first row's cell in that column when there is one; with no rows only the
        ' message is returned.
        If grid.RowCount > 0 AndAlso columnIndex >= 0 AndAlso columnIndex < grid.ColumnCount Then
            Return Fail(grid, grid.Rows(0).Cells(columnIndex), message)
        End If
        Return message
    End Function

    Private Shared Function Fail(grid As DataGridView,
                                 cell As DataGridViewCell,
                                 message As String) As String
        ' Sets the cell's error mark and tries to move focus there; any exception from changing
        ' CurrentCell is ignored so the message is still returned.
        cell.ErrorText = message
        Try
            grid.CurrentCell = cell
        Catch
        End Try
        Return message
    End Function
End Class

''' <summary>Строит схему расстановки непосредственно из текущего состояния таблицы марок и альбомов.</summary>
Public NotInheritable Class BridgeBeamPlacementSnapshot
    Private Sub New()
    End Sub

    ''' <summary>Создаёт схему с полной копией выбранных моделей для каждого пролёта и ряда.</summary>
    ''' <param name="grid">Таблица марок балок.</param>
    ''' <param name="resolver">Функция поиска XML-файла альбома по его имени.</param>
    ''' <returns>Схема, индексированная пролётом и рядом.</returns>
    ''' <exception cref="BuildStageException">Таблица заполнена с ошибкой или содержит битые ссылки.</exception>
    Public Shared Function Capture(grid As DataGridView,
                                   resolver As Func(Of String, String)
                                   ) As Dictionary(Of Integer, Dictionary(Of Integer, BeamI))
        ' Unlike the validator, every failure here is thrown as BuildStageException, and every
        ' cell is checked, whatever its type.
        If grid Is Nothing Then
            Throw Failure("Таблица марок балок недоступна.")
        End If
        If resolver Is Nothing Then
            Throw Failure("Каталог альбомов балок недоступен.")
        End If

        ' After this passes, every column Tag is a distinct Integer from 1 to ColumnCount, which
        ' the later CInt(column.Tag) calls rely on.
        Dim spanError = BridgeBeamAlbumSelectionValidator.ValidateSpanIdentifiers(grid)
        If Not String.IsNullOrEmpty(spanError) Then
            Throw Failure(spanError)
        End If

        Dim rows As New List(Of DataGridViewRow)()
        Dim rowNumbers As New HashSet(Of Integer)()
        Dim placement As Dictionary(Of Integer, Dictionary(Of Integer, BeamI))
        Dim xmlPaths As Dictionary(Of String, String)
        Dim beamCache As BridgeCustomBeamAlbumCache

        For Each row As DataGridViewRow In grid.Rows
            If row.IsNewRow Then
                Continue For
            End If

            ' Row numbers come from row.Tag and must be unique Integers; they become the inner
            ' dictionary keys.
            If Not TypeOf row.Tag Is Integer Then
                Throw FailureAt(grid,
                                If(row.Cells.Count > 0, row.Cells(0), Nothing),
                                "Не задан номер ряда балки для строки " & (row.Index + 1) & ".")
            End If

            Dim rowNumber = CInt(row.Tag)
            If Not rowNumbers.Add(rowNumber) Then
                Throw FailureAt(grid,
                                If(row.Cells.Count > 0, row.Cells(0), Nothing),
                                "Номера рядов балок должны быть уникальными.")
            End If
            rows.Add(row)
        Next

        If rows.Count = 0 Then
            Throw Failure("Таблица марок балок пуста.")
        End If

        ' One inner dictionary per span is created up front, so every span key exists before any
        ' beam is added.
        placement = New Dictionary(Of Integer, Dictionary(Of Integer, BeamI))()
        For Each column As DataGridViewColumn In grid.Columns
            placement.Add(CInt(column.Tag), New Dictionary(Of Integer, BeamI)())
        Next

        ' Resolver results are remembered per trimmed album name, ignoring case, so the resolver
        ' runs once per album in this capture.
        xmlPaths = New Dictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase)
        beamCache = New BridgeCustomBeamAlbumCache()

        For Each row In rows
            Dim rowNumber = CInt(row.Tag)
            For columnIndex = 0 To grid.ColumnCount - 1
                Dim cell = row.Cells(columnIndex)
                Dim macro As String = Convert.ToString(cell.Value).Trim()
                If macro.Length = 0 Then
                    Throw FailureAt(grid,
                                    cell,
                                    "Выберите марку балки для каждого ряда и пролёта.")
                End If

                Dim payload = TryCast(cell.Tag, String())
                If payload Is Nothing OrElse payload.Length = 0 OrElse String.IsNullOrWhiteSpace(payload(0)) Then
                    Throw FailureAt(grid, cell, "Для выбранной марки не указан альбом.")
                End If

                ' The album name is trimmed before lookup and is stored on the beam in that
                ' trimmed form.
                Dim albumName As String = payload(0).Trim()
                Dim xmlPath As String = Nothing
                If Not xmlPaths.TryGetValue(albumName, xmlPath) Then
                    Try
                        xmlPath = resolver(albumName)
                    Catch ex As Exception
                        Throw FailureAt(grid,
                                        cell,
                                        "Не удалось найти альбом «" & albumName & "»: " & ex.Message,
                                        ex)
                    End Try
                    ' The resolved path is cached even when blank, and the File.Exists check below
                    ' then fails every cell that uses that album.
                    xmlPaths.Add(albumName, xmlPath)
                End If

                If String.IsNullOrWhiteSpace(xmlPath) OrElse Not File.Exists(xmlPath) Then
                    Throw FailureAt(grid,
                                    cell,
                                    "Не найден XML-файл альбома «" & albumName & "».")
                End If

                Dim source As BeamI
                Try
                    source = beamCache.ReadAlbum(xmlPath) _
                        .FirstOrDefault(Function(candidate) String.Equals(candidate.model, macro, System.StringComparison.Ordinal))
                Catch ex As Exception
                    Throw FailureAt(grid,
                                    cell,
                                    "Не удалось прочитать альбом «" & albumName & "»: " & ex.Message,
                                    ex)
                End Try

                If source Is Nothing Then
                    Throw FailureAt(grid,
                                    cell,
                                    "Марка «" & macro & "» отсутствует в альбоме «" & albumName & "».")
                End If

                ' A JSON round trip makes an independent copy, so setting span, row and album on
                ' it does not change the cached album beam shared by other cells with the same
                ' mark.
                Dim beam As BeamI = Newtonsoft.Json.JsonConvert.DeserializeObject(Of BeamI)(
                    Newtonsoft.Json.JsonConvert.SerializeObject(source))
                Dim column = CInt(grid.Columns(columnIndex).Tag)
                beam.numberProlet = column
                beam.numberRow = rowNumber
                beam.nameAlbum = albumName
                ' Row numbers were checked unique, so Add cannot hit a duplicate key within a
                ' span.
                placement(column).Add(rowNumber, beam)
            Next
        Next

        Return placement
    End Function

    ''' <summary>
    ''' Wraps the reason with a fixed stage title, a fixed hint to reselect albums and marks, and
    ''' the fixed string "PlacementFixedBeams", keeping any inner exception.
    ''' </summary>
    Private Shared Function Failure(reason As String,
                                    Optional innerException As Exception = Nothing) As BuildStageException
        Return New BuildStageException(
            "Проверка марок балок",
            reason,
            "Повторно выберите альбомы и марки балок для всех пролётов и рядов.",
            "PlacementFixedBeams",
            innerException)
    End Function

    Private Shared Function FailureAt(grid As DataGridView,
                                      cell As DataGridViewCell,
                                      reason As String,
                                      Optional innerException As Exception = Nothing) As BuildStageException
        ' A null cell, as for a row without cells, skips the grid marking and still returns the
        ' exception.
        If cell IsNot Nothing Then
            cell.ErrorText = reason
            Try
                grid.CurrentCell = cell
            Catch
            End Try
        End If
        Return Failure(reason, innerException)
    End Function
End Class
