''' <summary>
''' Wraps an integer offset for display: ToString gives "центр 0" for zero, "Л" plus the signed
''' number for negatives (-3 gives "Л-3"), and "П+" plus the number for positives (2 gives "П+2").
''' </summary>
Friend NotInheritable Class SupportBeamRowItem
    Private _value As Integer

    Friend Sub New(value As Integer)
        _value = value
    End Sub

    Friend ReadOnly Property Value As Integer
        Get
            Return _value
        End Get
    End Property

    Public Overrides Function ToString() As String
        If Value = 0 Then Return "центр 0"
        If Value < 0 Then Return "Л" & Value.ToString()
        Return "П+" & Value.ToString()
    End Function
End Class
