' Holds a mutable X, Y, Z point with an integer point number; BridgeConeTerrainConformingStrip
' uses it for grid nodes, terrain vertices and computed cell corners.
Option Strict On
Option Explicit On

Imports BridgeSectionMenu
Imports Topomatic.Alg.Layers.Contour
Imports Topomatic.Alg.Road
Imports System.Math
Imports System.Numerics
Imports CegDtm = Topomatic.Alg.Layers.CegDtm
Imports Topomatic.Alg.Layers
Imports Topomatic.Dtm
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Smt
Imports Topomatic.Sfc.Layer
Imports Topomatic.Smt
Imports Topomatic.Stg
Imports Curve3 = Topomatic.Alg.Layers.Contour.Curve3
Imports Point = Topomatic.Alg.Layers.Contour.Point

Public Class BridgeConeDesignPoint

    ''' <summary>
    ''' X
    ''' </summary>
    Public Property X As Double

    ''' <summary>
    ''' Y
    ''' </summary>
    Public Property Y As Double

    ''' <summary>
    ''' Z
    ''' </summary>
    Public Property Z As Double

    ''' <summary>
    ''' Номер точки на оси
    ''' </summary>
    Public Property PointNumber() As Integer

    Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
        Me.X = X
        Me.Y = Y
        Me.Z = Z
        ' The constructor takes no number, so every new point starts at 0 until the property is
        ' set; the strip builder never sets it.
        PointNumber = 0
    End Sub
End Class
