' Keeps a per-thread, stack-like context holding a snapshot of one support's target axis,
' reference station and support count, plus optional per-support row clearances and per-id axis
' lengths. Begin validates the inputs, copies them into a new State and pushes it, and the
' returned scope remembers the state it replaced. The shared readers always look at the innermost
' state on the calling thread. Disposing a scope restores the state that was active when it was
' created, so nested scopes must be disposed in reverse order of creation, as Using blocks do.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports Topomatic.Dwg.Entities

Friend NotInheritable Class BridgeCoordinatedRotationScope
    Implements IDisposable

    ''' <summary>
    ''' ThreadStatic gives each thread its own chain, so a scope opened on one thread is invisible
    ''' to readers on another, and every thread starts with Nothing.
    ''' </summary>
    <ThreadStatic>
    Private Shared ActiveState As State

    ''' <summary>
    ''' The state that was active when this scope was built; Dispose puts it back, so the scopes
    ''' form a linked stack.
    ''' </summary>
    Private ReadOnly _previous As State
    ''' <summary>
    ''' Makes a second Dispose a no-op, so a repeated call cannot restore this scope's predecessor
    ''' over a newer scope's state.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Private: scopes are created only through Begin, after validation and copying.
    ''' </summary>
    Private Sub New(state As State)
        _previous = ActiveState
        ActiveState = state
    End Sub

    Friend Shared ReadOnly Property IsActive As Boolean
        Get
            Return ActiveState IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' False when no length snapshot was given or it was empty.
    ''' </summary>
    Friend Shared ReadOnly Property HasTargetAxisLengths As Boolean
        Get
            Return ActiveState IsNot Nothing AndAlso
                   ActiveState.BearingAxisLengths IsNot Nothing AndAlso
                   ActiveState.BearingAxisLengths.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Convenience overload with neither clearances nor axis lengths.
    ''' </summary>
    Friend Shared Function Begin(supportNumber As Integer,
                                 referenceStation As Double,
                                 targetAxis As DwgLine,
                                 supportCount As Integer) As IDisposable
        Return Begin(supportNumber,
                     referenceStation,
                     targetAxis,
                     supportCount,
                     Nothing,
                     Nothing)
    End Function

    ''' <summary>
    ''' Convenience overload without the axis length snapshot.
    ''' </summary>
    Friend Shared Function Begin(supportNumber As Integer,
                                 referenceStation As Double,
                                 targetAxis As DwgLine,
                                 supportCount As Integer,
                                 clearances As Dictionary(Of Integer, Dictionary(Of Integer, Double))) As IDisposable
        Return Begin(supportNumber,
                     referenceStation,
                     targetAxis,
                     supportCount,
                     clearances,
                     Nothing)
    End Function

    Friend Shared Function Begin(supportNumber As Integer,
                                 referenceStation As Double,
                                 targetAxis As DwgLine,
                                 supportCount As Integer,
                                 clearances As Dictionary(Of Integer, Dictionary(Of Integer, Double)),
                                 bearingAxisLengths As Dictionary(Of String, Double)) As IDisposable
        ' Support numbers are one-based: with supportCount 3, values 1 to 3 pass and 0 or 4 throw.
        ' All checks run before anything is pushed, so a failed Begin leaves the active state
        ' unchanged.
        If supportNumber <= 0 OrElse supportNumber > supportCount Then Throw New ArgumentOutOfRangeException(NameOf(supportNumber))
        If Double.IsNaN(referenceStation) OrElse Double.IsInfinity(referenceStation) Then Throw New ArgumentOutOfRangeException(NameOf(referenceStation))
        If targetAxis Is Nothing OrElse targetAxis.Length <= 0 Then Throw New ArgumentException("Не задана ось опоры для согласованного поворота.", NameOf(targetAxis))
        If supportCount < 2 Then Throw New ArgumentOutOfRangeException(NameOf(supportCount))

        ' A separate DwgLine holding the same endpoints, so reassigning endpoints on the caller's
        ' line later does not alter the snapshot.
        Dim savedTargetAxis = New DwgLine With {
            .StartPoint = targetAxis.StartPoint,
            .EndPoint = targetAxis.EndPoint
        }
        Dim savedClearances As Dictionary(Of Integer, Dictionary(Of Integer, Double)) = Nothing
        If clearances IsNot Nothing Then
            savedClearances = New Dictionary(Of Integer, Dictionary(Of Integer, Double))()
            For Each supportClearances In clearances
                ' Outer keys must be valid support numbers and null row maps are rejected; row
                ' keys themselves are not checked.
                If supportClearances.Key <= 0 OrElse supportClearances.Key > supportCount OrElse supportClearances.Value Is Nothing Then Throw New ArgumentException("Некорректный снимок зазоров опор.", NameOf(clearances))
                Dim savedRows = New Dictionary(Of Integer, Double)()

                For Each clearance In supportClearances.Value
                    ' Clearances must be finite and may be zero, so zero is a real value rather
                    ' than "missing".
                    If Double.IsNaN(clearance.Value) OrElse Double.IsInfinity(clearance.Value) OrElse clearance.Value < 0 Then Throw New ArgumentException("Некорректный снимок зазоров опор.", NameOf(clearances))
                    savedRows(clearance.Key) = clearance.Value
                Next

                savedClearances(supportClearances.Key) = savedRows
            Next
        End If

        Dim savedLengths As Dictionary(Of String, Double) = Nothing
        If bearingAxisLengths IsNot Nothing Then
            ' Ordinal comparison makes ids exact and case-sensitive: "A1" and "a1" are separate
            ' entries.
            savedLengths = New Dictionary(Of String, Double)(StringComparer.Ordinal)
            For Each axisLength In bearingAxisLengths
                ' Unlike clearances, lengths must be strictly positive; a blank id or a length of
                ' 0 throws.
                If String.IsNullOrWhiteSpace(axisLength.Key) OrElse
                   Double.IsNaN(axisLength.Value) OrElse
                   Double.IsInfinity(axisLength.Value) OrElse
                   axisLength.Value <= 0 Then Throw New ArgumentException("Некорректный снимок длин балок.", NameOf(bearingAxisLengths))
                savedLengths(axisLength.Key) = axisLength.Value
            Next
        End If

        Return New BridgeCoordinatedRotationScope(New State With {
            .SupportNumber = supportNumber,
            .ReferenceStation = referenceStation,
            .TargetAxis = savedTargetAxis,
            .SupportCount = supportCount,
            .Clearances = savedClearances,
            .BearingAxisLengths = savedLengths
        })
    End Function

    ''' <summary>
    ''' Returns False and leaves the ByRef arguments untouched when no scope is active; otherwise
    ''' hands out a fresh copy of the axis so callers cannot modify the stored one.
    ''' </summary>
    Friend Shared Function TryGet(ByRef supportNumber As Integer,
                                  ByRef referenceStation As Double,
                                  ByRef targetAxis As DwgLine,
                                  ByRef supportCount As Integer) As Boolean
        If ActiveState Is Nothing Then Return False
        supportNumber = ActiveState.SupportNumber
        referenceStation = ActiveState.ReferenceStation
        targetAxis = New DwgLine With {
            .StartPoint = ActiveState.TargetAxis.StartPoint,
            .EndPoint = ActiveState.TargetAxis.EndPoint
        }
        supportCount = ActiveState.SupportCount
        Return True
    End Function

    Friend Shared Function TryGetClearance(supportNumber As Integer, rowNumber As Integer, ByRef clearance As Double) As Boolean
        ' Zero is also a valid stored clearance, so callers must rely on the return value, not on
        ' this default, to detect absence.
        clearance = 0.0R
        If ActiveState Is Nothing OrElse ActiveState.Clearances Is Nothing Then Return False
        Dim rows As Dictionary(Of Integer, Double) = Nothing
        ' Missing support and missing row both yield False, e.g. support 2 present but row 5
        ' absent.
        If Not ActiveState.Clearances.TryGetValue(supportNumber, rows) OrElse rows Is Nothing Then Return False
        Return rows.TryGetValue(rowNumber, clearance)
    End Function

    Friend Shared Function TryGetTargetAxisLength(idElement As String, ByRef length As Double) As Boolean
        ' Blank ids are rejected up front, matching the rule that Begin never stores them.
        length = 0.0R
        If ActiveState Is Nothing OrElse ActiveState.BearingAxisLengths Is Nothing OrElse String.IsNullOrWhiteSpace(idElement) Then Return False
        Return ActiveState.BearingAxisLengths.TryGetValue(idElement, length)
    End Function

    ''' <summary>
    ''' Restores exactly the state that preceded this scope, not necessarily Nothing, so an outer
    ''' scope becomes active again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        ActiveState = _previous
    End Sub

    ''' <summary>
    ''' Immutable in practice: only Begin fills it, and readers copy the axis out rather than
    ''' exposing it.
    ''' </summary>
    Private NotInheritable Class State
        Friend SupportNumber As Integer
        Friend ReferenceStation As Double
        Friend TargetAxis As DwgLine
        Friend SupportCount As Integer
        Friend Clearances As Dictionary(Of Integer, Dictionary(Of Integer, Double))
        Friend BearingAxisLengths As Dictionary(Of String, Double)
    End Class
End Class
