''' <summary>
''' Decides when to stop capturing an utterance. ShouldFinish returns True once elapsed time reaches
''' the maximum, or once speech was detected and trailing silence reaches EndSilenceMilliseconds.
''' With limits of 10000 and 800, speech followed by 900 ms of silence finishes the utterance, while
''' no speech waits until 10000. The pre-roll value is only stored here.
''' </summary>
Friend NotInheritable Class BridgeVoiceVadPolicy
    Friend Sub New(preRollMilliseconds As Integer,
                   trailingSilenceMilliseconds As Integer,
                   maximumDurationMilliseconds As Integer)
        _PreRollMilliseconds = preRollMilliseconds
        _EndSilenceMilliseconds = trailingSilenceMilliseconds
        _MaxUtteranceMilliseconds = maximumDurationMilliseconds
    End Sub

    Friend ReadOnly Property PreRollMilliseconds As Integer
    Friend ReadOnly Property EndSilenceMilliseconds As Integer
    Friend ReadOnly Property MaxUtteranceMilliseconds As Integer

    Friend Function ShouldFinish(speechDetected As Boolean,
                                 elapsedMilliseconds As Integer,
                                 trailingSilenceMilliseconds As Integer) As Boolean
        If elapsedMilliseconds >= MaxUtteranceMilliseconds Then Return True
        Return speechDetected AndAlso trailingSilenceMilliseconds >= EndSilenceMilliseconds
    End Function
End Class
