Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Public Class FuncJson
    ''' <summary>
    ''' Проверяет, является ли строка валидным JSON.
    ''' </summary>
    Public Shared Function IsValidJson(ByVal jsonString As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonString) Then
            Return False
        End If

        Try
            JToken.Parse(jsonString)

            Return True
        Catch ex As Exception
            ' Не парсится - не JSON
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Извлекает значение из JSON строки по указанному имени поля.
    ''' </summary>
    ''' <param name="strJson">JSON строка</param>
    ''' <param name="nameField">Имя поля для извлечения</param>
    ''' <returns>Значение поля или пустая строка, если поле не найдено</returns>
    Public Shared Function getValue(ByVal strJson As String, ByVal nameField As String) As String
        ' Проверка входных данных
        If String.IsNullOrEmpty(strJson) OrElse String.IsNullOrEmpty(nameField) Then
            ' Empty text is returned for bad input, a missing field and a null value alike, so
            ' callers cannot tell these apart from a real empty string.
            Return ""
        End If

        Try
            ' Проверка на валидность JSON
            If Not IsValidJson(strJson) Then
                Return ""
            End If

            ' Парсим JSON
            Dim jsonObject As JObject = JObject.Parse(strJson)

            ' Ищем поле без учета регистра
            Dim matchingProperty = jsonObject.Properties() _
            .Where(Function(p) String.Equals(p.Name, nameField, StringComparison.OrdinalIgnoreCase)) _
            .Select(Function(p) p.Name) _
            .FirstOrDefault()

            ' Only the first case-insensitive match is used, so if "Name" and "name" both exist,
            ' the later one is never read.
            If matchingProperty IsNot Nothing Then
                Dim token As JToken = jsonObject(matchingProperty)
                If token IsNot Nothing AndAlso token.Type <> JTokenType.Null Then
                    Return token.ToString()
                Else
                    Return ""
                End If
            End If

            ' Поле не найдено
            Return ""

        Catch ex As Exception
            ' Если что-то пошло не так, просто возвращаем пустую строку
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Устанавливает значение в JSON строке по указанному имени поля.
    ''' </summary>
    ''' <param name="strJson">JSON строка</param>
    ''' <param name="nameField">Имя поля для установки</param>
    ''' <param name="valueToSet">Значение для установки</param>
    ''' <returns>True, если значение успешно установлено, иначе False</returns>
    Public Shared Function setValue(ByRef strJson As String, ByVal nameField As String, ByVal valueToSet As String) As Boolean
        If String.IsNullOrEmpty(strJson) OrElse String.IsNullOrEmpty(nameField) Then
            Return False
        End If

        Try
            ' IsValidJson also accepts arrays and scalars; for those JObject.Parse throws and the
            ' catch returns False.
            If Not IsValidJson(strJson) Then
                Return False
            End If

            ' Парсим JSON
            Dim jsonObject As JObject = JObject.Parse(strJson)

            ' Ищем поле без учета регистра
            Dim matchingProperty = jsonObject.Properties() _
            .Where(Function(p) String.Equals(p.Name, nameField, StringComparison.OrdinalIgnoreCase)) _
            .Select(Function(p) p.Name) _
            .FirstOrDefault()

            If matchingProperty IsNot Nothing Then
                ' Обновляем значение
                jsonObject(matchingProperty) = valueToSet
            Else
                ' Добавляем новое поле
                jsonObject.Add(nameField, valueToSet)
            End If

            ' JToken.ToString writes indented JSON, so the returned text is reformatted even when
            ' only one value changed.
            strJson = jsonObject.ToString()

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Set nameField module or Serie with type check. Return status (bool) set value
    ''' </summary>
    ''' <param name="strJson">Module</param>
    ''' <param name="nameField">Serie</param>
    ''' <param name="valueToSet">Value</param>
    ''' <returns>Bool</returns>
    Public Shared Function setTypedValue(ByRef strJson As String, ByVal nameField As String, ByVal valueToSet As String) As Boolean
        If String.IsNullOrWhiteSpace(strJson) OrElse String.IsNullOrEmpty(nameField) OrElse valueToSet Is Nothing Then
            Return False
        End If

        Try
            ' Парсим JSON
            Dim jsonObject As JObject = JObject.Parse(strJson)

            ' Ищем поле
            Dim targetProperty = jsonObject.Properties().
            FirstOrDefault(Function(p) String.Equals(p.Name, nameField, StringComparison.OrdinalIgnoreCase))

            If targetProperty Is Nothing Then
                Return False ' Поле не найдено
            End If

            ' Проверка типа и попытка преобразования значения
            Dim typedValue As JToken = Nothing

            ' The type of the current value decides the conversion, so a field that holds null, an
            ' object or an array can never be set here.
            Select Case targetProperty.Value.Type
                Case JTokenType.String
                    typedValue = New JValue(valueToSet)
                Case JTokenType.Integer
                    Dim intVal As Integer
                    If Not Integer.TryParse(valueToSet, NumberStyles.Integer, CultureInfo.InvariantCulture, intVal) Then
                        Return False
                    End If
                    ' Integer.TryParse caps input at the Int32 range, so a value outside
                    ' ±2147483647 or a decimal such as "3.0" is rejected, even though the stored
                    ' token is widened to Long.
                    typedValue = New JValue(CLng(intVal))
                Case JTokenType.Float
                    Dim dblVal As Double
                    ' NaN and Infinity are refused because standard JSON has no literal for them.
                    If Not Double.TryParse(valueToSet, NumberStyles.Float, CultureInfo.InvariantCulture, dblVal) OrElse
                   Double.IsNaN(dblVal) OrElse Double.IsInfinity(dblVal) Then
                        Return False
                    End If
                    typedValue = New JValue(dblVal)
                Case JTokenType.Boolean
                    Dim boolVal As Boolean
                    ' Boolean.TryParse ignores case but accepts only "true" or "false", not "1" or
                    ' "0".
                    If Not Boolean.TryParse(valueToSet, boolVal) Then
                        Return False
                    End If
                    typedValue = New JValue(boolVal)
                Case JTokenType.Date
                    Dim dateVal As Date
                    ' RoundtripKind keeps a trailing Z or offset as the DateTime's Kind instead of
                    ' converting to local time.
                    If Not Date.TryParse(valueToSet, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, dateVal) Then
                        Return False
                    End If
                    typedValue = New JValue(dateVal)
                Case Else
                    Return False ' Неподдерживаемый тип
            End Select

            ' Установка значения
            targetProperty.Value = typedValue

            ' Сериализация обратно
            strJson = jsonObject.ToString()
            Return True

        Catch
            Return False
        End Try
    End Function


    Public Shared Function ParseJsonToDictionary(json As String) As Dictionary(Of String, Object)
        Dim dict As New Dictionary(Of String, Object)

        If String.IsNullOrWhiteSpace(json) Then
            Return dict
        End If

        Try
            Dim jsonObj As JObject = JObject.Parse(json)

            For Each prop In jsonObj.Properties()
                Dim key As String = prop.Name
                Dim token As JToken = prop.Value

                ' Типизация значений при извлечении
                Select Case token.Type
                    Case JTokenType.String
                        Dim value As String = token.ToString()
                        dict.Add(key, value)

                    Case JTokenType.Integer
                        Dim value As Integer
                        ' Integers outside the Int32 range fail this parse and their key is
                        ' silently left out of the dictionary.
                        If Integer.TryParse(token.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, value) Then
                            dict.Add(key, value)
                        End If

                    Case JTokenType.Float
                        Dim value As Double = token.Value(Of Double)()
                        dict.Add(key, value)

                    Case JTokenType.Boolean
                        Dim value As Boolean = token.Value(Of Boolean)()
                        dict.Add(key, value)

                    Case JTokenType.Date
                        ' JObject.Parse turns ISO-like date strings into Date tokens by default,
                        ' so such fields come back as DateTime rather than String.
                        Dim value As DateTime = token.Value(Of DateTime)()
                        dict.Add(key, value)

                    Case Else
                        ' Неподдерживаемые типы пропускаются
                End Select
            Next

        Catch ex As Exception
            ' Обработка ошибок парсинга
            Throw New ArgumentException("Неверный JSON", ex)
        End Try

        Return dict
    End Function

    ''' <summary>
    ''' Reads a JSON object as JObject.Parse does, but keeps date-like strings as strings.
    ''' </summary>
    Friend Shared Function ParseObjectKeepingStrings(ByVal payload As String) As JObject
        Using reader As New JsonTextReader(New IO.StringReader(payload)) With {.DateParseHandling = DateParseHandling.None}
            Dim result = JObject.Load(reader)
            ' Reading on to the end refuses trailing content, as JObject.Parse does.
            While reader.Read()
            End While
            Return result
        End Using
    End Function

End Class
