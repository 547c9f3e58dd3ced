' Holds one row of thickness data: a span number, a signed row index and a total in millimetres.
' The constructor validates the values, and the row's sign picks its caption.
Imports System.Globalization

Public NotInheritable Class BridgeBeamThicknessRow

    Public Sub New(span As Integer, row As Integer, totalMillimeters As Double)
        ' Span must be at least 1, and the total must be a finite non-negative number. Row may
        ' have any sign, because RowCaption depends on it.
        If span < 1 Then
            Throw New ArgumentOutOfRangeException(NameOf(span))
        End If
        If Double.IsNaN(totalMillimeters) OrElse Double.IsInfinity(totalMillimeters) OrElse totalMillimeters < 0.0 Then
            Throw New ArgumentOutOfRangeException(NameOf(totalMillimeters))
        End If

        Me.Span = span
        Me.Row = row
        Me.TotalMillimeters = totalMillimeters
    End Sub

    Public ReadOnly Property Span As Integer
    Public ReadOnly Property Row As Integer
    Public ReadOnly Property TotalMillimeters As Double

    Public ReadOnly Property RowCaption As String
        Get
            ' The sign picks the prefix: Row = -3 gives "Ряд Л-3", Row = 2 gives "Ряд П-2", and 0
            ' falls through to "Ось".
            If Row < 0 Then
                Return "Ряд Л-" & Math.Abs(Row).ToString(CultureInfo.InvariantCulture)
            End If
            If Row > 0 Then
                Return "Ряд П-" & Row.ToString(CultureInfo.InvariantCulture)
            End If
            Return "Ось"
        End Get
    End Property

End Class
