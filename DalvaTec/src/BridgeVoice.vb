' Counts and summarizes the distinct 3D beam model objects of one bridge from flat fact records,
' matches a spoken answer against a list of names, and drives an external Python speech-synthesis
' worker. The query helpers canonicalize IDs so that GUIDs compare equal whatever their case or
' braces, and they count each object only once. The synthesis client starts one worker process in
' its constructor. It sends one request at a time as a JSON line and reads lines until the reply
' carrying the same id arrives.
Imports System.Threading
Friend NotInheritable Class BridgeVoiceRecognitionEventArgs
Inherits EventArgs
Friend Sub New(ByVal value As String)
Text = value
End Sub

Friend ReadOnly Property Text As String
End Class

Friend NotInheritable Class BridgeVoiceEntityFact
Friend Sub New(ByVal objectId As String, ByVal bridgeId As String, ByVal objectType As Integer,
ByVal isModel3D As Boolean)
Me.ObjectId = If(objectId, String.Empty)
Me.BridgeId = If(bridgeId, String.Empty)
Me.ObjectType = objectType
Me.IsModel3D = isModel3D
End Sub

Friend ReadOnly Property ObjectId As String
Friend ReadOnly Property BridgeId As String
Friend ReadOnly Property ObjectType As Integer
Friend ReadOnly Property IsModel3D As Boolean
End Class

Friend NotInheritable Class BridgeVoiceBeamFact
Friend Sub New(ByVal objectId As String, ByVal bridgeId As String, ByVal objectType As Integer,
ByVal isModel3D As Boolean, ByVal spanNumber As Integer, ByVal rowNumber As Integer)
Me.ObjectId = If(objectId, String.Empty)
Me.BridgeId = If(bridgeId, String.Empty)
Me.ObjectType = objectType
Me.IsModel3D = isModel3D
Me.SpanNumber = spanNumber
Me.RowNumber = rowNumber
End Sub

Friend ReadOnly Property ObjectId As String
Friend ReadOnly Property BridgeId As String
Friend ReadOnly Property ObjectType As Integer
Friend ReadOnly Property IsModel3D As Boolean
Friend ReadOnly Property SpanNumber As Integer
Friend ReadOnly Property RowNumber As Integer
End Class

Friend NotInheritable Class BridgeVoiceSpanBeamCount
Friend Sub New(ByVal spanNumber As Integer, ByVal count As Integer)
Me.SpanNumber = spanNumber
Me.Count = count
End Sub

Friend ReadOnly Property SpanNumber As Integer
Friend ReadOnly Property Count As Integer
End Class

Friend NotInheritable Class BridgeVoiceBeamSummary
Friend Sub New(ByVal total As Integer, ByVal withoutSpan As Integer,
ByVal bySpan As IEnumerable(Of BridgeVoiceSpanBeamCount))
Me.Total = total
Me.WithoutSpan = withoutSpan
' ToArray copies the sequence into a new array, so later changes to the source do not reach the
' summary; Nothing gives an empty array.
Me.BySpan = If(bySpan, Enumerable.Empty(Of BridgeVoiceSpanBeamCount)()).ToArray()
End Sub

Friend ReadOnly Property Total As Integer
Friend ReadOnly Property WithoutSpan As Integer
Friend ReadOnly Property BySpan As BridgeVoiceSpanBeamCount()
End Class

Friend NotInheritable Class BridgeVoiceModelQuery
''' <summary>
''' Object type code for beam models; both counting methods skip facts of any other type.
''' </summary>
Private Const BeamModelType As Integer = 163

Private Sub New()
End Sub

''' <summary>
''' Counts distinct canonical object IDs among 3D beam-type facts whose canonical bridge ID matches;
''' a null list or blank bridge ID returns 0. Example: object IDs "{ABC}" and "abc" for the same
''' bridge count as 1.
''' </summary>
Friend Shared Function CountActualBeamModels(
ByVal facts As IEnumerable(Of BridgeVoiceEntityFact),
ByVal bridgeId As String) As Integer
If facts Is Nothing Then Return 0
Dim nBridge As String = CanonicalId(bridgeId)
If nBridge.Length = 0 Then Return 0
Dim objects As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
For Each fact As BridgeVoiceEntityFact In facts
If fact Is Nothing OrElse Not fact.IsModel3D OrElse
fact.ObjectType <> BeamModelType OrElse
Not String.Equals(CanonicalId(fact.BridgeId), nBridge, StringComparison.OrdinalIgnoreCase) Then
Continue For
End If
Dim nObject As String = CanonicalId(fact.ObjectId)
' Blank object IDs are dropped rather than all counted as one empty key.
If nObject.Length > 0 Then objects.Add(nObject)
Next
Return objects.Count
End Function

''' <summary>
''' Returns the zero-based index of the only name equal to the answer after NormalizeName. A null
''' list, blank answer, no match or a second match returns -1. Example: names "Span", " span" with
''' answer "SPAN" give -1.
''' </summary>
Friend Shared Function FindUniqueNameIndex(
ByVal names As IEnumerable(Of String),
ByVal answer As String) As Integer
If names Is Nothing OrElse String.IsNullOrWhiteSpace(answer) Then Return -1
Dim target As String = NormalizeName(answer)
Dim result As Integer = -1
Dim index As Integer = 0
For Each name As String In names
If String.Equals(NormalizeName(name), target, StringComparison.Ordinal) Then
' A second match ends the search, so an ambiguous answer never picks the first hit.
If result >= 0 Then Return -1
result = index
End If
index += 1
Next
Return result
End Function

''' <summary>
''' Total is the distinct beam count. WithoutSpan counts beams with span number zero or below.
''' BySpan lists positive spans in ascending order, because the SortedDictionary keeps its keys
''' sorted.
''' </summary>
Friend Shared Function SummarizeActualBeamModels(
ByVal facts As IEnumerable(Of BridgeVoiceBeamFact),
ByVal bridgeId As String) As BridgeVoiceBeamSummary
Dim nBridge As String = CanonicalId(bridgeId)
If facts Is Nothing OrElse nBridge.Length = 0 Then Return New BridgeVoiceBeamSummary(
0, 0, Nothing)
Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
Dim bySpan As New SortedDictionary(Of Integer, Integer)
Dim withoutSpan As Integer = 0
For Each fact As BridgeVoiceBeamFact In facts
If fact Is Nothing OrElse Not fact.IsModel3D OrElse
fact.ObjectType <> BeamModelType OrElse
Not String.Equals(CanonicalId(fact.BridgeId), nBridge, StringComparison.OrdinalIgnoreCase) Then Continue For
Dim nObject As String = CanonicalId(fact.ObjectId)
' seen.Add returns False for a repeated ID, so a duplicated beam counts once under its first
' fact's span. Example: one object listed with span 2, then span 3, counts only under span 2.
If nObject.Length = 0 OrElse Not seen.Add(nObject) Then Continue For
If fact.SpanNumber <= 0 Then
withoutSpan += 1
ElseIf bySpan.ContainsKey(fact.SpanNumber) Then
bySpan(fact.SpanNumber) += 1
Else
bySpan.Add(fact.SpanNumber, 1)
End If
Next
Return New BridgeVoiceBeamSummary(
seen.Count, withoutSpan,
bySpan.Select(Function(item) New BridgeVoiceSpanBeamCount(item.Key, item.Value)))
End Function

''' <summary>
''' Text that parses as a GUID becomes the lowercase hyphenated "D" form. Other text is trimmed,
''' stripped of surrounding braces and lowercased. Blank input gives an empty string, which callers
''' treat as missing.
''' </summary>
Private Shared Function CanonicalId(
ByVal value As String) As String
If String.IsNullOrWhiteSpace(value) Then Return String.Empty
Dim parsed As Guid
If Guid.TryParse(value.Trim(), parsed) Then Return parsed.ToString("D")
Return value.Trim().Trim("{"c, "}"c).ToLowerInvariant()
End Function

Private Shared Function NormalizeName(
ByVal value As String) As String
If String.IsNullOrWhiteSpace(value) Then Return String.Empty
' Folding ё into е lets spellings with and without that letter match.
Return value.Trim().ToLowerInvariant().Replace("ё"c, "е"c)
End Function
End Class

Friend NotInheritable Class BridgeVoiceSileroClient
Implements IDisposable

''' <summary>
''' Holds the Python runtime and model, serves as the worker's working directory and is the base for
''' returned audio paths.
''' </summary>
Private ReadOnly _root As String
Private ReadOnly _process As Process
''' <summary>
''' Serializes use of the shared stdin/stdout pipes, so requests and replies from concurrent calls
''' cannot interleave.
''' </summary>
Private ReadOnly _gate As New SemaphoreSlim(1, 1)

Friend Sub New(
ByVal root As String)
_root = root
' The script is located next to this assembly, while the interpreter and model come from root.
' Each path is quoted so spaces survive. The -u flag stops Python buffering its output, so each
' reply line arrives as soon as it is written.
Dim script As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(BridgeVoiceSileroClient).Assembly.Location),
"VoiceAssistant", "silero_worker.py")
Dim python As String = IO.Path.Combine(root, "python", "python.exe")
Dim model As String = IO.Path.Combine(root, "models", "v5_cis_base_nostress.pt")
_process = New Process With {.StartInfo = New ProcessStartInfo With {
.FileName = python, .Arguments = "-u """ & script & """ """ & model & """ """ & root & """",
.WorkingDirectory = root, .UseShellExecute = False, .CreateNoWindow = True,
.RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True,
.StandardOutputEncoding = System.Text.Encoding.UTF8, .StandardErrorEncoding = System.Text.Encoding.UTF8}}
Try
If Not _process.Start() Then Throw New InvalidOperationException("Не удалось запустить локальный синтез речи.")
' Reads standard error in the background so the pipe keeps draining.
_process.BeginErrorReadLine()
Catch
' The instance never reaches the caller after a failed start, so the process is disposed here
' before rethrowing.
_process.Dispose()
Throw
End Try
End Sub

Public Sub Dispose() Implements IDisposable.Dispose
Try
' Errors from Kill are swallowed, for example when the process exits in between, so disposal still
' completes.
If Not _process.HasExited Then _process.Kill()
Catch ex As Exception
End Try
_process.Dispose()
_gate.Dispose()
End Sub

''' <summary>
''' Returns the full local path of the WAV file the worker reports, under _root with platform
''' separators.
''' </summary>
Friend Async Function SynthesizeAsync(
ByVal text As String,
Optional ByVal cancellationToken As CancellationToken = Nothing) As Task(Of String)
Await _gate.WaitAsync(cancellationToken)
Try
cancellationToken.ThrowIfCancellationRequested()
If _process.HasExited Then Throw New InvalidOperationException("Локальный синтез речи завершился.")
Dim id As String = Guid.NewGuid().ToString("N")
Dim output As String = "temp/tts-" & id & ".wav"
Dim request As New Newtonsoft.Json.Linq.JObject() From {{"id", id}, {"text", text}, {"output", output}}
Dim line As New System.Text.StringBuilder()
' No indentation and escaped non-ASCII keep each request on one ASCII line, so the newline marks
' where it ends.
Using writer As New Newtonsoft.Json.JsonTextWriter(New IO.StringWriter(line)) With {
.Formatting = Newtonsoft.Json.Formatting.None, .StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.EscapeNonAscii}
request.WriteTo(writer)
End Using
Await _process.StandardInput.WriteLineAsync(line.ToString())
cancellationToken.ThrowIfCancellationRequested()
Await _process.StandardInput.FlushAsync()
cancellationToken.ThrowIfCancellationRequested()
Do
cancellationToken.ThrowIfCancellationRequested()
Dim response As String = Await _process.StandardOutput.ReadLineAsync()
If response Is Nothing Then Throw New InvalidOperationException("Локальный синтез речи не вернул звук.")
Dim json As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(response)
' Replies with another id, such as a leftover from an earlier cancelled call, are skipped.
If json.Value(Of String)("id") <> id Then Continue Do
Dim [error] As String = json.Value(Of String)("error")
If Not String.IsNullOrWhiteSpace([error]) Then Throw New InvalidOperationException([error])
Return IO.Path.Combine(_root, json.Value(Of String)("audio").Replace("/"c, IO.Path.DirectorySeparatorChar))
Loop
Finally
' Dispose may already have disposed the semaphore, so that exception is ignored.
Try
_gate.Release()
Catch ex As ObjectDisposedException
End Try
End Try
End Function
End Class
