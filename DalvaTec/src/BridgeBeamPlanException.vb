''' <summary>
''' Wraps a beam outline failure with its span and row numbers in a Russian message; innerException
''' must not be Nothing.
''' </summary>
Public NotInheritable Class BridgeBeamPlanException
  Inherits InvalidOperationException

  Public Sub New(ByVal spanNumber As Integer, ByVal rowNumber As Integer, ByVal innerException As Exception)
    MyBase.New("Не удалось построить плановый контур балки: пролёт " & CStr(spanNumber) & ", ряд " & CStr(rowNumber) & ". " & innerException.Message, innerException)
  End Sub

End Class
