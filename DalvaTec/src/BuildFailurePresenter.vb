''' <summary>
''' Writes build failure reports to the trace log, as the project's other diagnostics are.
''' </summary>
Friend NotInheritable Class BuildFailurePresenter

    Private Sub New()
    End Sub

    Friend Shared Sub WriteLog(report As BuildFailureReport)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))
        Trace.WriteLine(report.ToString())
    End Sub
End Class
