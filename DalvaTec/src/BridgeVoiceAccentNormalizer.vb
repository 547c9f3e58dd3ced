' Rewrites text for speech synthesis by replacing each rule's Source spelling with its Synthesis
' form, matched case-insensitively as a whole token. BridgeVoicePronunciation turns null strings
' into empty ones, and Apply then skips rules whose source is empty.
Imports System.Text.RegularExpressions

Friend NotInheritable Class BridgeVoicePronunciation
    Friend Sub New(source As String, synthesis As String)
        Me.Source = If(source, String.Empty)
        Me.Synthesis = If(synthesis, String.Empty)
    End Sub

    Friend ReadOnly Property Source As String
    Friend ReadOnly Property Synthesis As String
End Class

Friend NotInheritable Class BridgeVoiceAccentNormalizer
    Private Sub New()
    End Sub

    Friend Shared Function Apply(text As String, rules As IEnumerable(Of BridgeVoicePronunciation)) As String
        If text Is Nothing Then Return String.Empty
        If rules Is Nothing Then Return text

        Dim normalized = text
        ' Longer sources run first, so a rule for "ab c" replaces its phrase before a rule for
        ' "ab" can split it.
        For Each rule As BridgeVoicePronunciation In From item In rules
            Where item IsNot Nothing AndAlso item.Source.Length > 0
            Order By item.Source.Length Descending
            ' A letter, digit, underscore or plus on either side blocks a match, so a source "C"
            ' matches neither inside "C++" nor inside "ABC".
            Dim pattern = "(?<![\p{L}\p{Nd}_+])" &
                Regex.Escape(rule.Source) &
                "(?![\p{L}\p{Nd}_+])"
            normalized = Regex.Replace(
                normalized,
                pattern,
                rule.Synthesis,
                RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        Next
        Return normalized
    End Function
End Class
