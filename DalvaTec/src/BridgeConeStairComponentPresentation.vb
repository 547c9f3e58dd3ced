''' <summary>
''' Maps stair component role codes and material codes to Russian display captions, and formats a
''' mass as text only for steel. The functions are shared and stateless, and unknown codes pass
''' through unchanged, with null becoming an empty string.
''' </summary>
Friend NotInheritable Class BridgeConeStairComponentPresentation
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function RoleCaption(role As String) As String
        ' Matching is exact and case-sensitive, so "Step" is returned unchanged.
        Select Case role
            Case "step"
                Return "Ступень"
            Case "platform"
                Return "Площадка"
            Case "stringer"
                Return "Косоур"
            Case "support"
                Return "Стойка"
            Case "footing"
                Return "Фундамент"
            Case "bearing"
                Return "Опорная балка"
            Case "rail-post"
                Return "Стойка ограждения"
            Case "rail-handrail"
                Return "Поручень"
            Case "rail-infill"
                Return "Заполнение ограждения"
            Case "platform-frame"
                Return "Рама площадки"
            Case "base-plate"
                Return "Опорная плита"
            Case "step-support"
                Return "Опора ступени"
            Case Else
                Return If(role, String.Empty)
        End Select
    End Function

    Friend Shared Function MaterialCaption(material As String) As String
        ' Ordinal comparison means "steel" gets no caption and no mass.
        If String.Equals(material, "Concrete", StringComparison.Ordinal) Then
            Return "Бетон"
        End If
        If String.Equals(material, "Steel", StringComparison.Ordinal) Then
            Return "Сталь"
        End If

        Return If(material, String.Empty)
    End Function

    Friend Shared Function SteelMass(material As String, mass As Double) As String
        If Not String.Equals(material, "Steel", StringComparison.Ordinal) Then
            Return String.Empty
        End If

        ' Invariant culture keeps a dot separator, and the format drops trailing zeros, so 12.50
        ' gives "12.5" and 3.0 gives "3".
        Return mass.ToString("0.###############", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
