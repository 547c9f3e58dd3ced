' Holds a validated copy of a cube drawing's settings that is used to save or restore a session.
' The constructor checks the model, both scales, the exact set of three dimension offsets, the
' style and the title fields, and it stores its own copies of the offset points.
' GetDimensionOffset and CopyOffsets hand out fresh copies as well, so callers cannot reach the
' stored points. SemanticallyEquals compares every value, which lets CubeDrawingSession skip
' applying a snapshot that equals its state.
Imports System.Collections.Generic
Imports System.Linq

Namespace DrawingCore
Public NotInheritable Class CubeDrawingSnapshot
    ''' <summary>
    ''' Fixed order in which offsets are checked, copied, exported and compared.
    ''' </summary>
    Private Shared ReadOnly DimensionIds As String() = {
        CubeDimensionIds.Width,
        CubeDimensionIds.Height,
        CubeDimensionIds.Depth
    }

    Private ReadOnly _offsets As Dictionary(Of String, PaperPoint2)

    Public Sub New(
        model As CuboidModel,
        orthoScale As Double,
        isoScale As Double,
        offsets As IDictionary(Of String, PaperPoint2),
        style As CubeDrawingStyle,
        titleFields As CubeDrawingTitleFields)

        If model Is Nothing Then
            Throw New ArgumentNullException(NameOf(model))
        End If
        ValidateScale(orthoScale, NameOf(orthoScale))
        ValidateScale(isoScale, NameOf(isoScale))
        If offsets Is Nothing Then
            Throw New ArgumentNullException(NameOf(offsets))
        End If
        ' Together with the presence check below, this accepts only the three required keys. For
        ' example, four entries fail here even when the three required ones are present.
        If offsets.Count <> DimensionIds.Length Then
            Throw New ArgumentException("Снимок должен содержать ровно три смещения размеров.", NameOf(offsets))
        End If

        _offsets = New Dictionary(Of String, PaperPoint2)(StringComparer.Ordinal)
        For Each dimensionId In DimensionIds
            Dim offset As PaperPoint2 = Nothing
            ' A key that is present but holds Nothing is rejected like a missing key.
            If Not offsets.TryGetValue(dimensionId, offset) OrElse offset Is Nothing Then
                Throw New ArgumentException("Снимок не содержит обязательное смещение размера.", NameOf(offsets))
            End If
            ' Offsets must be finite; NaN or an infinite X or Y throws.
            If Double.IsNaN(offset.X) OrElse Double.IsInfinity(offset.X) OrElse
               Double.IsNaN(offset.Y) OrElse Double.IsInfinity(offset.Y) Then
                Throw New ArgumentException("Смещение размера должно быть конечным.", NameOf(offsets))
            End If
            ' Stored as a new point, so the snapshot holds no point shared with the caller.
            _offsets.Add(dimensionId, New PaperPoint2(offset.X, offset.Y))
        Next

        ' Style and title fields are checked after the offsets, so a bad offsets argument is
        ' reported first.
        If style Is Nothing Then
            Throw New ArgumentNullException(NameOf(style))
        End If
        If titleFields Is Nothing Then
            Throw New ArgumentNullException(NameOf(titleFields))
        End If

        Me.Model = model
        Me.OrthoScale = orthoScale
        Me.IsoScale = isoScale
        Me.Style = style
        Me.TitleFields = titleFields
    End Sub

    Public ReadOnly Property Model As CuboidModel
    Public ReadOnly Property OrthoScale As Double
    Public ReadOnly Property IsoScale As Double
    Public ReadOnly Property Style As CubeDrawingStyle
    Public ReadOnly Property TitleFields As CubeDrawingTitleFields

    ''' <summary>
    ''' Returns a new point on each call; an unknown id throws in Validate before the lookup.
    ''' </summary>
    Public Function GetDimensionOffset(dimensionId As String) As PaperPoint2
        CubeDimensionIds.Validate(dimensionId)
        Dim offset = _offsets(dimensionId)
        Return New PaperPoint2(offset.X, offset.Y)
    End Function

    Friend Function CopyOffsets() As Dictionary(Of String, PaperPoint2)
        Dim result As New Dictionary(Of String, PaperPoint2)(StringComparer.Ordinal)
        For Each dimensionId In DimensionIds
            result.Add(dimensionId, GetDimensionOffset(dimensionId))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns False for Nothing. It compares models by size only, then the scales, style, title
    ''' fields and each offset's X and Y in DimensionIds order.
    ''' </summary>
    Public Function SemanticallyEquals(other As CubeDrawingSnapshot) As Boolean
        If other Is Nothing OrElse
           Model.Width <> other.Model.Width OrElse
           Model.Height <> other.Model.Height OrElse
           Model.Depth <> other.Model.Depth OrElse
           OrthoScale <> other.OrthoScale OrElse
           IsoScale <> other.IsoScale OrElse
           Not Style.SemanticallyEquals(other.Style) OrElse
           Not TitleFields.SemanticallyEquals(other.TitleFields) Then
            Return False
        End If

        For Each dimensionId In DimensionIds
            Dim left = _offsets(dimensionId)
            Dim right = other._offsets(dimensionId)
            If left.X <> right.X OrElse left.Y <> right.Y Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Shared Sub ValidateScale(value As Double, parameterName As String)
        If value <= 0.0 OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New ArgumentException("Знаменатель масштаба должен быть конечным положительным числом.", parameterName)
        End If
    End Sub
End Class
End Namespace
