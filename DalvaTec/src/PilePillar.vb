Imports Newtonsoft.Json

''' <summary>
''' Pile of a support, stored as the KeyParameter of the axisPile record; piles stand in a grid
''' of rows and columns under the cap.
''' </summary>
<Serializable()>
Public Class PilePillar
    Inherits PillarElement

    Public Enum TypePile
        Drilling = 0
        IBeam = 1
        Prismatic = 2
    End Enum

    Public Property Type As TypePile = TypePile.Drilling
    Public Property NumberSubPillars As Integer
    Public Property NumberRow As Integer
    Public Property NumberColumn As Integer
    Public Property Height As Double
    Public Property Diameter As Double
    Public Property Width As Double
    ''' <summary>Embedment of the pile head in the cap, metres.</summary>
    Public Property TopSeal As Double
    ''' <summary>Inclination of the pile, degrees.</summary>
    Public Property AngleX As Double
    Public Property AngleY As Double
    ''' <summary>Widened foot of a bored pile.</summary>
    Public Property Expand As Boolean
    Public Property WidthExpand As Double
    Public Property HeightExpand As Double
    Public Property HeightDownExpand As Double
    Public Property DegExpand As Double
    Public Property TopElevation As Double
    Public Property BottomElevation As Double
    Public Property OffsetX As Double
    Public Property OffsetY As Double
    Public Property OffsetBottomX As Double
    Public Property OffsetBottomY As Double
    ''' <summary>Rotation of the section in plan, radians.</summary>
    Public Property Rotation As Double

    ''' <summary>
    ''' The piles of a sub-support (0: every sub-support) ordered by row and column; Nothing when
    ''' there are none. An unreadable record gives a Nothing entry.
    ''' </summary>
    Public Shared Function getPilePillarToArray(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                                numberPillar As Integer, numberSubPillar As Integer) As PilePillar()
        Dim items = FindElements(objects, numberPillar, numberSubPillar, {"NumberSubPillars", "NumberSubPillar"},
                                 StructureElement.typeObject.axisPile)
        If items.Count = 0 Then Return Nothing
        Return items.Select(Function(item) item.getPilePillar()).
            OrderBy(Function(value) If(value Is Nothing, Integer.MaxValue, value.NumberRow)).
            ThenBy(Function(value) If(value Is Nothing, Integer.MaxValue, value.NumberColumn)).ToArray()
    End Function

    ''' <summary>
    ''' True when a grid row tag names a numeric pile property (compared without case;
    ''' "numberColl" is the column number).
    ''' </summary>
    Public Shared Function IsNumericPilePropertyTag(tag As String) As Boolean
        If String.IsNullOrWhiteSpace(tag) Then Return False
        If String.Equals(tag, "numberColl", StringComparison.OrdinalIgnoreCase) Then Return True
        Dim found = GetType(PilePillar).GetProperty(tag.Trim(),
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase)
        Return found IsNot Nothing AndAlso
               (found.PropertyType Is GetType(Double) OrElse found.PropertyType Is GetType(Integer))
    End Function
End Class
