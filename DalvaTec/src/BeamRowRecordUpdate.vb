' Rewrites one beam axis record in place. It first checks that the record is a beam axis with an
' identifier, a linked line and readable JSON parameters for the same span and row as the updated
' beam. It then moves the line's endpoints to the beam's computed axis points, replaces the stored
' parameters with the serialized beam, and passes the line and record to the caller's writer. A
' failed check throws before anything is touched, but a false result from the writer throws after
' the line and KeyParameter have already been changed.
Imports Newtonsoft.Json
Imports Topomatic.Dwg.Entities

''' <summary>Точное обновление записи оси балки внутри одной операции перестройки.</summary>
Friend NotInheritable Class BeamRowRecordUpdate
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The writer decides how the modified line and record are persisted; returning False turns
    ''' into an exception rather than a False result from this method.
    ''' </summary>
    Friend Shared Function Apply(
        target As StructureElement,
        updatedBeam As BeamI,
        writeRecord As Func(Of DwgEntity, StructureElement, Boolean)) As DwgLine
        If target Is Nothing Then
            Throw New ArgumentNullException(NameOf(target))
        End If
        If updatedBeam Is Nothing Then
            Throw New ArgumentNullException(NameOf(updatedBeam))
        End If
        If writeRecord Is Nothing Then
            Throw New ArgumentNullException(NameOf(writeRecord))
        End If
        If target.Name <> StructureElement.typeObject.axisBeam Then
            Throw New InvalidOperationException("Запись не является осью балки.")
        End If
        If String.IsNullOrWhiteSpace(target.IdElement) Then
            Throw New InvalidOperationException("У записи оси балки отсутствует идентификатор.")
        End If

        Dim axisLine = TryCast(target.DWGEntity, DwgLine)
        If axisLine Is Nothing Then
            Throw New InvalidOperationException("Запись оси балки не связана с линией.")
        End If

        Dim parameters As BeamI
        Try
            ' A JSON error is wrapped so callers only have to handle InvalidOperationException for
            ' a bad record; a JSON "null" payload gives Nothing and is caught just below.
            parameters = JsonConvert.DeserializeObject(Of BeamI)(target.KeyParameter)
        Catch ex As JsonException
            Throw New InvalidOperationException("Параметры оси балки повреждены.", ex)
        End Try
        If parameters Is Nothing Then
            Throw New InvalidOperationException("Параметры оси балки отсутствуют.")
        End If
        ' The stored span and row must equal the updated beam's, so parameters for one beam can
        ' never be written onto another beam's axis record.
        If parameters.numberProlet <> updatedBeam.numberProlet OrElse
           parameters.numberRow <> updatedBeam.numberRow Then
            Throw New InvalidOperationException("Ось балки относится к другому пролету или ряду.")
        End If
        If updatedBeam._elementBridgePoint Is Nothing Then
            Throw New InvalidOperationException("Не рассчитаны точки оси балки.")
        End If

        ' Geometry is changed before the parameters, and both before writeRecord, so the writer
        ' sees the line and record already in their new state.
        axisLine.StartPoint = updatedBeam._elementBridgePoint.StartAxisPoint
        axisLine.EndPoint = updatedBeam._elementBridgePoint.EndAxisPoint
        target.KeyParameter = JsonConvert.SerializeObject(updatedBeam)
        If Not writeRecord(axisLine, target) Then
            Throw New InvalidOperationException("Не удалось сохранить параметры оси балки.")
        End If
        Return axisLine
    End Function
End Class
