' Describes a drawing sheet: its format and orientation, its size in millimetres, the frame and
' title block rectangles and display captions, all fixed at construction. Standard A4 to A0 sheets
' come from the public constructor using ISO 216 sizes. Grids of A4 modules go through
' CreateA4Modules and the private constructor, which limits each count to 1 to 20 and each side to
' 5000 mm. Both constructors apply the same frame and title block rules, and SemanticallyEquals
' compares only the inputs that the other values are derived from.
Imports System.Drawing
Imports System.Globalization

Namespace DrawingCore
Public NotInheritable Class SheetPageFormat
    'в мм
    Private Const MaximumSideMm As Double = 5000.0
    Private ReadOnly _Kind As SheetFormatKind
    Private ReadOnly _Orientation As SheetOrientation
    ''' <summary>
    ''' _Columns and _Rows are set only for A4Modules and stay Nothing for the standard formats.
    ''' </summary>
    Private ReadOnly _Columns As Integer?
    Private ReadOnly _Rows As Integer?
    Private ReadOnly _WidthMm As Double
    Private ReadOnly _HeightMm As Double
    Private ReadOnly _FrameBounds As RectangleF
    Private ReadOnly _TitleBlockBounds As RectangleF
    Private ReadOnly _FormatCaption As String
    Private ReadOnly _CompactFormatCaption As String
    Public Sub New(ByVal kind As SheetFormatKind, ByVal orientation As SheetOrientation)
        If Not [Enum].IsDefined(GetType(SheetFormatKind), kind) Then _
            Throw New ArgumentOutOfRangeException(NameOf(kind))
        ' A4Modules is refused here because it needs column and row counts that only
        ' CreateA4Modules supplies.
        If kind = SheetFormatKind.A4Modules Then _
            Throw New ArgumentException("Для дополнительного формата используйте CreateA4Modules.", NameOf(kind))
        If Not [Enum].IsDefined(GetType(SheetOrientation), orientation) Then _
            Throw New ArgumentOutOfRangeException(NameOf(orientation))

        Dim shortSide As Double = Nothing
        Dim longSide As Double = Nothing
        Select Case kind
            Case SheetFormatKind.A4
                shortSide = 210.0
                longSide = 297.0
            Case SheetFormatKind.A3
                shortSide = 297.0
                longSide = 420.0
            Case SheetFormatKind.A2
                shortSide = 420.0
                longSide = 594.0
            Case SheetFormatKind.A1
                shortSide = 594.0
                longSide = 841.0
            Case SheetFormatKind.A0
                shortSide = 841.0
                longSide = 1189.0
        End Select
        _Kind = kind
        _Orientation = orientation
        ' Portrait puts the short side across, so A3 portrait is 297 × 420 mm and A3 landscape is
        ' 420 × 297 mm.
        _WidthMm = If(orientation = SheetOrientation.Portrait, shortSide, longSide)
        _HeightMm = If(orientation = SheetOrientation.Portrait, longSide, shortSide)
        ' The frame keeps a 20 mm margin at X 0 and 5 mm on the other sides, while A4 landscape
        ' uses 5 mm at X 0 and 20 mm at the high-Y edge. For A3 landscape this gives 20, 5 to 415,
        ' 292. WidthMm and HeightMm are read through the properties, so both size fields must be
        ' assigned first.
        If kind = SheetFormatKind.A4 AndAlso orientation = SheetOrientation.Landscape Then
            _FrameBounds = RectangleF.FromLTRB(5.0F, 5.0F, CSng(WidthMm - 5.0), CSng(HeightMm - 20.0))
        Else
            _FrameBounds = RectangleF.FromLTRB(20.0F, 5.0F, CSng(WidthMm - 5.0), CSng(HeightMm - 5.0))
        End If
        ' The title block is 185 × 55 mm, ending 5 mm from the right edge and spanning Y 5 to 60;
        ' on A4 portrait it runs from X 20 to 205, starting at the frame's left edge.
        _TitleBlockBounds = RectangleF.FromLTRB(CSng(WidthMm - 190.0), 5.0F, CSng(WidthMm - 5.0), 60.0F)
        _FormatCaption = kind.ToString()
        ' Reads the property assigned just above, so standard formats use one caption, such as A3,
        ' for both forms.
        _CompactFormatCaption = FormatCaption
    End Sub
    Private Sub New(ByVal orientation As SheetOrientation, ByVal columns As Integer, ByVal rows As Integer)
        If Not [Enum].IsDefined(GetType(SheetOrientation), orientation) Then _
            Throw New ArgumentOutOfRangeException(NameOf(orientation))
        ' Counts are capped at 20, but the 5000 mm side limit below is tighter on the long edge:
        ' portrait allows at most 16 rows (16 × 297 = 4752, 17 × 297 = 5049), and landscape allows
        ' at most 16 columns.
        If columns < 1 OrElse columns > 20 Then _
            Throw New ArgumentOutOfRangeException(NameOf(columns))
        If rows < 1 OrElse rows > 20 Then _
            Throw New ArgumentOutOfRangeException(NameOf(rows))

        _Kind = SheetFormatKind.A4Modules
        _Orientation = orientation
        _Columns = columns
        _Rows = rows
        ' Each module keeps the orientation of a single A4 sheet, so landscape 3 × 2 gives 891 ×
        ' 420 mm.
        If orientation = SheetOrientation.Portrait Then
            _WidthMm = 210.0R * columns
            _HeightMm = 297.0R * rows
        Else
            _WidthMm = 297.0R * columns
            _HeightMm = 210.0R * rows
        End If
        If WidthMm > MaximumSideMm Then _
            Throw New ArgumentOutOfRangeException(NameOf(columns), _
                                                  "Сторона дополнительного формата не должна превышать 5000 мм.")
        If HeightMm > MaximumSideMm Then _
            Throw New ArgumentOutOfRangeException(NameOf(rows), _
                                                  "Сторона дополнительного формата не должна превышать 5000 мм.")
        ' IsPhysicalA4Landscape reads Kind, Orientation, Columns and Rows, so they must be
        ' assigned before this point; a 1 × 1 landscape module is a plain 297 × 210 sheet and gets
        ' the A4 landscape frame.
        If IsPhysicalA4Landscape Then
            _FrameBounds = RectangleF.FromLTRB(5.0F, 5.0F, CSng(WidthMm - 5.0), CSng(HeightMm - 20.0))
        Else
            _FrameBounds = RectangleF.FromLTRB(20.0F, 5.0F, CSng(WidthMm - 5.0), CSng(HeightMm - 5.0))
        End If
        _TitleBlockBounds = RectangleF.FromLTRB(CSng(WidthMm - 190.0), 5.0F, CSng(WidthMm - 5.0), 60.0F)
        ' For landscape 3 × 2 the full caption reads Доп. 3×2 A4 (891×420 мм) and the compact
        ' caption A4 3×2.
        _FormatCaption = String.Format(CultureInfo.InvariantCulture,
                                      "Доп. {0}×{1} A4 ({2:0.###}×{3:0.###} мм)",
                                      columns, rows, WidthMm, HeightMm)
        _CompactFormatCaption = String.Format(CultureInfo.InvariantCulture, "A4 {0}×{1}", columns, rows)
    End Sub
    Public ReadOnly Property Kind As SheetFormatKind
        Get
            Return _Kind
        End Get
    End Property
    Public ReadOnly Property Orientation As SheetOrientation
        Get
            Return _Orientation
        End Get
    End Property
    Public ReadOnly Property Columns As Integer?
        Get
            Return _Columns
        End Get
    End Property
    Public ReadOnly Property Rows As Integer?
        Get
            Return _Rows
        End Get
    End Property
    Public ReadOnly Property WidthMm As Double
        Get
            Return _WidthMm
        End Get
    End Property
    Public ReadOnly Property HeightMm As Double
        Get
            Return _HeightMm
        End Get
    End Property
    Public ReadOnly Property FrameBounds As RectangleF
        Get
            Return _FrameBounds
        End Get
    End Property
    Public ReadOnly Property TitleBlockBounds As RectangleF
        Get
            Return _TitleBlockBounds
        End Get
    End Property
    Public ReadOnly Property FormatCaption As String
        Get
            Return _FormatCaption
        End Get
    End Property
    Friend ReadOnly Property CompactFormatCaption As String
        Get
            Return _CompactFormatCaption
        End Get
    End Property
    Friend ReadOnly Property IsPhysicalA4Landscape As Boolean
        Get
            Return Orientation = SheetOrientation.Landscape AndAlso
                   ((Kind = SheetFormatKind.A4) OrElse
                    (Kind = SheetFormatKind.A4Modules AndAlso
                     Columns.HasValue AndAlso Columns.GetValueOrDefault() = 1 AndAlso
                     Rows.HasValue AndAlso Rows.GetValueOrDefault() = 1))
        End Get
    End Property
    Public Shared Function CreateA4Modules(ByVal orientation As SheetOrientation,
                                           ByVal columns As Integer, ByVal rows As Integer) As SheetPageFormat
        Return New SheetPageFormat(orientation, columns, rows)
    End Function
    ''' <summary>
    ''' Builds a new A3 landscape instance on each access.
    ''' </summary>
    Public Shared ReadOnly Property LegacyA3Landscape As SheetPageFormat
        Get
            Return New SheetPageFormat(SheetFormatKind.A3, SheetOrientation.Landscape)
        End Get
    End Property
    Public Function SemanticallyEquals(ByVal other As SheetPageFormat) As Boolean
        ' Only kind, orientation and counts are compared, since sizes, bounds and captions all
        ' follow from them; Object.Equals treats two Nothing counts as equal.
        Return other IsNot Nothing AndAlso
               Kind = other.Kind AndAlso Orientation = other.Orientation AndAlso
               Object.Equals(Columns, other.Columns) AndAlso Object.Equals(Rows, other.Rows)
    End Function
End Class
End Namespace
