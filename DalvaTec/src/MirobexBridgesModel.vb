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

    ''' <summary>
    ''' Set for a root that stands for one bridges model of the project (BridgePlanContextResolver.GetRoot):
    ''' whenever it is used, the shared fields are pointed at its own drawing, arrangement and surface.
    ''' </summary>
    Friend OwnsModel As Boolean
    Private _ownDrawing As Topomatic.Dwg.DwgModelSpace
    Private _ownSurface As Topomatic.Sfc.Surface
    Private _ownArrangement As Topomatic.Alg.Arrangement

    Private Sub UseOwnModel()
        If Not OwnsModel Then Return
        _drawing = _ownDrawing
        _surface = _ownSurface
        _arrangement = _ownArrangement
    End Sub

#End Region

    ''' <summary>Проверяет наличие открытого чертежа</summary>
    ''' <returns>Наличие открытого чертежа</returns>
    Public Shared Function CheckDrawing() As Boolean
        'Проверка наличия чертежа
        _surface = Nothing
        ' The surface was just cleared, so callers must assign Surface again after every check.
        _drawing = Topomatic.Alg.Runtime.ApplicationEngine.Current.Drawing
        _arrangement = If(_drawing Is Nothing, Nothing, _drawing.Arrangement)

        Return _drawing Is Nothing = False
    End Function

#Region "Static --------------"

    Public Property Surface As Topomatic.Sfc.Surface
        Get
            UseOwnModel()
            Return _surface
        End Get
        Set(ByVal Value As Topomatic.Sfc.Surface)
            _surface = Value
            _ownSurface = Value
        End Set
    End Property

    Public Property Drawing As Topomatic.Dwg.DwgModelSpace
        Get
            UseOwnModel()
            Return _drawing
        End Get
        Set(ByVal Value As Topomatic.Dwg.DwgModelSpace)
            _drawing = Value
            _ownDrawing = Value
        End Set
    End Property

    Public Property Arrangement As Topomatic.Alg.Arrangement
        Get
            UseOwnModel()
            Return _arrangement
        End Get
        Set(ByVal Value As Topomatic.Alg.Arrangement)
            _arrangement = Value
            _ownArrangement = Value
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

#Region "Snapshot ---------------"

    ''' <summary>Set when the model has changes not yet saved with the project.</summary>
    Public Property Modified As Boolean

    Private Const SnapshotMagic As String = "MIROBEX-BRIDGES-SNAPSHOT-2"

    ''' <summary>
    ''' Writes the bridges drawing (tables, blocks, entities with their extension dictionaries) and
    ''' the bridges surface (points, triangles, structure lines, patches) to the stream as an Stg
    ''' document. The position is left after the document.
    ''' </summary>
    Public Sub NativeSaveToStream(stream As System.IO.Stream)
        If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
        Dim document As New Topomatic.Stg.StgDocument()
        document.Body.AddString("Format", SnapshotMagic)
        If Drawing IsNot Nothing Then Drawing.SaveToStg(document.Body.AddArray("Drawing", Topomatic.Stg.StgType.Stg).AddNode())
        If Surface IsNot Nothing Then Surface.SaveToStg(document.Body.AddArray("Surface", Topomatic.Stg.StgType.Stg).AddNode())
        document.SaveToStreamAsBinary(stream)
    End Sub

    ''' <summary>
    ''' Reads the Stg document at the stream's current position and puts its content back into the
    ''' drawing and the surface. The drawing and surface objects stay the same; their content is
    ''' replaced. Throws InvalidDataException when the stream holds no snapshot of a bridges model.
    ''' </summary>
    Public Sub NativeLoadFromStream(stream As System.IO.Stream)
        If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
        Dim document As New Topomatic.Stg.StgDocument()
        document.LoadFromStreamAsBinary(stream)
        If document.Body.GetString("Format", Nothing) <> SnapshotMagic Then Throw New System.IO.InvalidDataException("Поток не содержит снимок модели мостов.")
        Dim drawingNode = document.Body.GetArray("Drawing", Topomatic.Stg.StgType.Stg)
        If Drawing IsNot Nothing AndAlso drawingNode IsNot Nothing Then Drawing.LoadFromStg(drawingNode.GetNode(0))
        Dim surfaceNode = document.Body.GetArray("Surface", Topomatic.Stg.StgType.Stg)
        If Surface IsNot Nothing AndAlso surfaceNode IsNot Nothing Then
            Surface.BeginUpdate("Откат модели мостов")
            Try
                Surface.LoadFromStg(surfaceNode.GetNode(0))
            Finally
                Surface.EndUpdate()
            End Try
            Surface.Invalidate()
        End If
    End Sub

#End Region

End Class
