Imports Topomatic.ApplicationPlatform
Imports Topomatic.Dwg
Imports Topomatic.Pipes.Layers
Imports Topomatic.Rsf
Imports Topomatic.Rsf.Layers
Imports Topomatic.Sites.Core
Imports Topomatic.Sfc
Imports Topomatic.Smt
Imports Topomatic.Acax.Import.Dxf
Imports Topomatic.Alg.Model
Imports Topomatic.FoundationClasses
Imports Topomatic.Alg.Layers
Public Class MirobexBridgesModel

#Region "Static --------------"

    ''' <summary>
    ''' These fields are shared, so every instance reads and writes the same values through the
    ''' properties below.
    ''' </summary>
    Public Shared _drawing As Topomatic.Dwg.DwgModelSpace
    Public Shared _surface As Topomatic.Sfc.Surface
    Private Shared _arrangement As Topomatic.Alg.Arrangement
    Private Shared gsCalculMode As Integer = 0

#End Region

    ''' <summary>Проверяет наличие открытого чертежа</summary>
    ''' <returns>Наличие открытого чертежа</returns>
    Public Shared Function CheckDrawing() As Boolean
        'Проверка наличия чертежа
        _surface = Nothing
        ' The surface was just cleared, so callers must assign Surface again after every check.
        _drawing = Topomatic.Alg.Runtime.ApplicationEngine.Current.Drawing
        _arrangement = Topomatic.Alg.Runtime.ApplicationEngine.Current.Drawing.Arrangement

        Return _drawing Is Nothing = False
    End Function

#Region "Static --------------"

    Public Property Surface As Topomatic.Sfc.Surface
        Get
            Return _surface
        End Get
        Set(ByVal Value As Topomatic.Sfc.Surface)
            _surface = Value
        End Set
    End Property

    Public Property Drawing As Topomatic.Dwg.DwgModelSpace
        Get
            Return _drawing
        End Get
        Set(ByVal Value As Topomatic.Dwg.DwgModelSpace)
            _drawing = Value
        End Set
    End Property

    Public Property Arrangement As Topomatic.Alg.Arrangement
        Get
            Return _arrangement
        End Get
        Set(ByVal Value As Topomatic.Alg.Arrangement)
            _arrangement = Value
        End Set
    End Property

    ''' <summary>
    ''' CalculMode is also shared across instances and starts at 0.
    ''' </summary>
    Public Property CalculMode As Integer
        Get
            Return gsCalculMode
        End Get
        Set(ByVal Value As Integer)
            gsCalculMode = Value
        End Set
    End Property

#End Region

End Class
