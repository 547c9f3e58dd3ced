' Captures one grillage owner's pile layout arrays as copies when it is built, and returns a fresh
' copy on every read, so neither the caller's original arrays nor later edits to returned arrays
' can change it. Construction goes through Create, which forwards to the private constructor. Any
' Nothing input becomes an empty array, so no getter ever returns Nothing.
Option Explicit On
Option Strict On

''' <summary>
''' Holds immutable pile layout parameters and built geometry for one grillage owner.
''' </summary>
Friend NotInheritable Class PileLayoutSourceSnapshot
    Private ReadOnly sourceOwner As Integer
    Private ReadOnly sourceCorners As Double(,)
    Private ReadOnly sourcePiles As Double(,)
    Private ReadOnly sourceEdges As Double(,)
    Private ReadOnly sourceAxisData As Double(,)
    Private ReadOnly sourceNominalSize As Double()

    Private Sub New(owner As Integer, corners As Double(,), piles As Double(,), edges As Double(,), axisData As Double(,), nominalSize As Double())
        sourceOwner = owner
        sourceCorners = CloneMatrix(corners, 3)
        sourcePiles = CloneMatrix(piles, 8)
        sourceEdges = CloneMatrix(edges, 6)
        sourceAxisData = CloneMatrix(axisData, 4)
        sourceNominalSize = If(nominalSize Is Nothing, Array.Empty(Of Double)(), CType(nominalSize.Clone(), Double()))
    End Sub

    Friend Shared Function Create(owner As Integer,
                                  corners As Double(,),
                                  piles As Double(,),
                                  edges As Double(,),
                                  axisData As Double(,),
                                  nominalSize As Double()) As PileLayoutSourceSnapshot
        Return New PileLayoutSourceSnapshot(owner, corners, piles, edges, axisData, nominalSize)
    End Function

    Friend ReadOnly Property Owner As Integer
        Get
            Return sourceOwner
        End Get
    End Property

    Friend ReadOnly Property Corners As Double(,)
        Get
            ' Each access clones, so every call allocates a new array and repeated reads in a loop
            ' should keep the result.
            Return CType(sourceCorners.Clone(), Double(,))
        End Get
    End Property

    Friend ReadOnly Property Piles As Double(,)
        Get
            Return CType(sourcePiles.Clone(), Double(,))
        End Get
    End Property

    Friend ReadOnly Property Edges As Double(,)
        Get
            Return CType(sourceEdges.Clone(), Double(,))
        End Get
    End Property

    Friend ReadOnly Property AxisData As Double(,)
        Get
            Return CType(sourceAxisData.Clone(), Double(,))
        End Get
    End Property

    Friend ReadOnly Property NominalSize As Double()
        Get
            Return CType(sourceNominalSize.Clone(), Double())
        End Get
    End Property

    ''' <summary>
    ''' emptyColumns only applies when source is Nothing; a non-null source keeps its own shape.
    ''' </summary>
    Private Shared Function CloneMatrix(source As Double(,), emptyColumns As Integer) As Double(,)
        Return If(source Is Nothing,
                  CType(Array.CreateInstance(GetType(Double), 0, emptyColumns), Double(,)),
                  CType(source.Clone(), Double(,)))
    End Function
End Class
