' Holds, inside the lab form, one annotation candidate that bundles a workspace host, basis,
' drawing session and sheet build result, and decides whether that result is disposed with it. By
' default the candidate owns the result and disposes it once. Detach gives that ownership up
' without disposing. Two small helpers pair a display caption with a value, and two event argument
' types carry cube dimension selection and drag data.
Option Strict On
Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Fluent
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.ComponentModel
Imports Topomatic.Controls
Imports Topomatic.Acax.Export
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Layer
Imports Topomatic.Dwg.Smt
Imports Topomatic.FoundationClasses

Partial Friend NotInheritable Class ProjectionDrawingLabForm
    Inherits Form

    Partial Private NotInheritable Class LabAnnotationCandidate
        Implements IProjectionAnnotationWorkspaceCandidate

        ''' <summary>
        ''' Stays True until Detach runs, and decides whether Dispose also disposes Result.
        ''' </summary>
        Private ownsResult As Boolean = True

        Private _OwnerHost As LabAnnotationWorkspaceHost
        Private _Basis As LabAnnotationBasis
        Private _Session As DrawingCore.ProjectionDrawingSession
        Private _Result As DrawingCore.ProjectionSheetBuildResult

        ''' <summary>
        ''' References are stored exactly as passed, and no argument is checked for Nothing.
        ''' </summary>
        Friend Sub New(ByVal ownerHostValue As LabAnnotationWorkspaceHost, ByVal basisValue As LabAnnotationBasis, ByVal sessionValue As DrawingCore.ProjectionDrawingSession, ByVal resultValue As DrawingCore.ProjectionSheetBuildResult)
            _OwnerHost = ownerHostValue
            _Basis = basisValue
            _Session = sessionValue
            _Result = resultValue
        End Sub

        Friend ReadOnly Property OwnerHost As LabAnnotationWorkspaceHost
            Get
                Return _OwnerHost
            End Get
        End Property

        Friend ReadOnly Property Basis As LabAnnotationBasis
            Get
                Return _Basis
            End Get
        End Property

        Friend ReadOnly Property Session As DrawingCore.ProjectionDrawingSession
            Get
                Return _Session
            End Get
        End Property

        Public ReadOnly Property Result As DrawingCore.ProjectionSheetBuildResult Implements IProjectionAnnotationWorkspaceCandidate.Result
            Get
                Return _Result
            End Get
        End Property

        ''' <summary>
        ''' Also reads True after Detach, because Detach sets the same flag that Dispose sets.
        ''' </summary>
        Public ReadOnly Property IsDisposed As Boolean Implements IProjectionAnnotationWorkspaceCandidate.IsDisposed
            Get
                Return disposedValue
            End Get
        End Property

        ''' <summary>
        ''' Gives up the result without disposing it, and marks the candidate finished. A later
        ''' Dispose then exits early and leaves Result usable by whoever else holds it.
        ''' </summary>
        Friend Sub Detach()
            ownsResult = False
            disposedValue = True
        End Sub

        ''' <summary>
        ''' Repeated calls do nothing after the first. The flag is set before Result is disposed, so
        ''' a re-entrant call cannot dispose it twice.
        ''' </summary>
        Public Sub Dispose() Implements IProjectionAnnotationWorkspaceCandidate.Dispose
            If disposedValue Then
                Exit Sub
            End If

            disposedValue = True

            ' A Nothing result is allowed and skipped.
            If ownsResult AndAlso Result IsNot Nothing Then
                Result.Dispose()
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Because ToString returns Caption, a list control shows the caption while Value keeps the
    ''' underlying object.
    ''' </summary>
    Private NotInheritable Class ChoiceItem
        Friend Sub New(ByVal caption As String, ByVal value As Object)
            Me.Caption = caption
            Me.Value = value
        End Sub
        Friend ReadOnly Property Caption As String
        Friend ReadOnly Property Value As Object
        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class


End Class

Public NotInheritable Class CubeDimensionSelectedEventArgs
    Inherits EventArgs
    Public Sub New(ByVal dimensionId As String)
        Me.DimensionId = dimensionId
    End Sub
    Public ReadOnly Property DimensionId As String
End Class

''' <summary>
''' Reports a dragged dimension by its id, together with the PaperPoint2 supplied as paperDelta.
''' </summary>
Public NotInheritable Class CubeDimensionDraggedEventArgs
    Inherits EventArgs
    Public Sub New(ByVal dimensionId As String, ByVal paperDelta As DalvaTec.DrawingCore.PaperPoint2)
        Me.DimensionId = dimensionId
        Me.PaperDelta = paperDelta
    End Sub
    Public ReadOnly Property DimensionId As String
    Public ReadOnly Property PaperDelta As DalvaTec.DrawingCore.PaperPoint2
End Class
