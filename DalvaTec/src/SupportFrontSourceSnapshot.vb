' Captures one owner's source state for the front projection, either as a ready capture with
' metadata or as a failure reason. The private constructor validates metadata and derives a
' Revision string. The cache joins these strings to decide whether a stored projection is still
' current. Success and Failed are the only ways to create an instance.
Imports System.Collections.ObjectModel

Friend NotInheritable Class SupportFrontSourceSnapshot
    Private ReadOnly metadataValue As ReadOnlyDictionary(Of String, SupportFrontElementMetadata)

    Private Sub New(owner As Integer, capture As DrawingCore.SourceCapture, metadata As IDictionary(Of String, SupportFrontElementMetadata), failureMessage As String)
        ' Owners are positive integers in both success and failure snapshots.
        If owner <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(owner))
        End If
        Me.Owner = owner
        Me.Capture = capture
        Me.FailureMessage = If(failureMessage, String.Empty)
        Dim metadataSnapshot = New Dictionary(Of String, SupportFrontElementMetadata)(StringComparer.Ordinal)
        If metadata IsNot Nothing Then
            For Each item In metadata
                ' Each entry must be non-null, keyed by its own BindingId under ordinal
                ' comparison, and belong to this owner. Any violation rejects the whole snapshot.
                If item.Value Is Nothing OrElse Not String.Equals(item.Key, item.Value.BindingId, StringComparison.Ordinal) OrElse item.Value.Owner <> owner OrElse metadataSnapshot.ContainsKey(item.Key) Then
                    Throw New ArgumentException("Метаданные фронтальной проекции содержат неоднозначный элемент.", NameOf(metadata))
                End If
                metadataSnapshot.Add(item.Key, item.Value)
            Next
        End If
        metadataValue = New ReadOnlyDictionary(Of String, SupportFrontElementMetadata)(metadataSnapshot)
        ' Ready exactly when a capture exists and there is no failure text, which is the Success
        ' path.
        IsReady = capture IsNot Nothing AndAlso Me.FailureMessage.Length = 0
        If IsReady Then
            Revision = BuildRevision(capture.SourceRevision, metadataSnapshot.Values)
        Else
            ' Failure revision has the form "failed|owner|message", so owner 3 failing with "x"
            ' gives "failed|3|x".
            Revision = "failed|" & owner.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & Me.FailureMessage
        End If
    End Sub

    Friend Shared Function Success(owner As Integer, capture As DrawingCore.SourceCapture, metadata As IDictionary(Of String, SupportFrontElementMetadata)) As SupportFrontSourceSnapshot
        If capture Is Nothing Then
            Throw New ArgumentNullException(NameOf(capture))
        End If
        If metadata Is Nothing Then
            Throw New ArgumentNullException(NameOf(metadata))
        End If
        Return New SupportFrontSourceSnapshot(owner, capture, metadata, Nothing)
    End Function

    Friend Shared Function Failed(owner As Integer, failureMessage As String) As SupportFrontSourceSnapshot
        ' A blank reason is rejected, and the stored reason is trimmed, which keeps a failed
        ' snapshot's FailureMessage non-empty.
        If String.IsNullOrWhiteSpace(failureMessage) Then
            Throw New ArgumentException("Причина ошибки фронтальной проекции не задана.", NameOf(failureMessage))
        End If
        Return New SupportFrontSourceSnapshot(owner, Nothing, Nothing, failureMessage.Trim())
    End Function

    Friend ReadOnly Property Owner As Integer
    Friend ReadOnly Property IsReady As Boolean
    Friend ReadOnly Property Revision As String
    Friend ReadOnly Property Capture As DrawingCore.SourceCapture
    Friend ReadOnly Property Metadata As IReadOnlyDictionary(Of String, SupportFrontElementMetadata)
        Get
            Return metadataValue
        End Get
    End Property

    Friend ReadOnly Property FailureMessage As String

    Private Shared Function BuildRevision(captureRevision As String, metadata As IEnumerable(Of SupportFrontElementMetadata)) As String
        ' Capture revision, then entries sorted ordinally by BindingId, each
        ' "id,owner,role,kind-as-integer", joined by ";". Capture "r1" with one entry
        ' a/3/post/kind 2 gives "r1|a,3,post,2". A change to any role or kind therefore
        ' invalidates the cache.
        Return $"{captureRevision}|{String.Join(";", metadata.OrderBy(Function(item) item.BindingId, StringComparer.Ordinal).Select(Function(item) String.Join(",", item.BindingId, item.Owner.ToString(Globalization.CultureInfo.InvariantCulture), item.Role, CInt(item.Kind).ToString(Globalization.CultureInfo.InvariantCulture))))}"
    End Function

End Class
