Imports Newtonsoft.Json
Imports Topomatic.Dwg.Entities

''' <summary>
''' The record attached to every generated entity of a bridge (axis, contour, 3D model). It is
''' stored in the entity's extension dictionary, table PROJECT_STRUCTURES (legacy PROJECT_BRIDGE),
''' sub-dictionary "Field": Label, Name, ClassObject, ClassBridgeObject, Description,
''' KeyParameters, IdStructure, IdElement, Note, all strings (enum values by member name).
''' IdObject and DWGEntity are set at run time only. KeyParameter holds the element parameters
''' as JSON; the get…() functions read it into the element classes.
''' </summary>
<Serializable()>
Public Class StructureElement

    ''' <summary>
    ''' Role of a tagged entity. Records store the member name; the numbers are compared by the
    ''' ribbon status (104 support axis, 163 beam model, 164–179 and 203 support 3D parts, 180
    ''' monolith, 205 pavement, 207 slab, 209 transition slab, 213–218 fence, 227 edge console), by
    ''' BridgeRotationService.IsSupportComponent (105–117, 120–154, 164–179, 183, 200–203) and by
    ''' the projection source (220–225 cone models), so the values must stay as they are.
    ''' </summary>
    Public Enum typeObject
        ''' <summary>
        ''' Null is the default of Name, so a record built by the parameterless constructor keeps
        ''' this role until one is assigned; GetDescription still gives it a caption of its own.
        ''' </summary>
        Null = 0
        OtherElement = 1

        ''' <summary>
        ''' Values from 100 up are the roles of bridge entities. The numbers, and not only the
        ''' names, are compared elsewhere, so a new role needs a value that no member in this list
        ''' uses yet.
        ''' </summary>
        axisBridge = 100
        boundaresBridge = 101
        axisTrajectoryPlacementBeams = 102
        axisBeam = 103
        axisPillar = 104

        ''' <summary>
        ''' Members 105–117 are the first support range listed in the summary. By that list,
        ''' axisPillarBeams (118) and beamPlanContour (119), declared just below, fall outside it,
        ''' so renumbering a member across these bounds changes whether it counts as a support part.
        ''' </summary>
        axisNozzle = 105
        contourNozzleTop = 106
        contourNozzleBottom = 107
        contourNozzleCabinetWall = 108
        contourNozzleLeftConsole = 109
        contourNozzleRightConsole = 110
        axisCabinetWall = 111
        contourCabinetWallTop = 112
        contourCabinetWallBottom = 113
        contourCabinetWallPlateTop = 114
        contourCabinetWallPlateBottom = 115
        lineCabinetWallPlate = 116
        axisRigel = 117

        axisPillarBeams = 118
        beamPlanContour = 119

        counterRigelTop = 120
        counterRigelBottom = 121
        contourRigelCenter = 122
        axisLeftHand = 123
        counterLeftHandTop = 124
        counterLeftHandBottom = 125
        counterLeftHandCorniceTop = 126
        counterLeftHandCorniceBottom = 127
        axisRightHand = 128
        counterRightHandTop = 129
        counterRightHandBottom = 130
        counterRightHandCorniceTop = 131
        counterRightHandCorniceBottom = 132
        axisLeftPostcard = 133
        counterLeftPostcardTop = 134
        counterLeftPostcardBottom = 135
        axisRightPostcard = 136
        counterRightPostcardTop = 137
        counterRightPostcardBottom = 138
        axisSubFermenters = 139
        counterSubFermentersTop = 140
        counterSubFermentersBottom = 141
        counterSubFermentersUTop = 142
        counterSubFermentersUBottom = 143
        axisRack = 144
        counterRackTop = 145
        counterRackBottom = 146
        axisGrillage = 147
        counterGrillageTop = 148
        counterGrillageBottom = 149
        axisPreparation = 150
        counterPreparationTop = 151
        counterPreparationBottom = 152
        axisPile = 153
        counterPileTop = 154

        ''' <summary>
        ''' The monolith-joint roles 155–158 and the beam contours 159–160 lie outside every support
        ''' range. So do the icecutter contours (161, 162), although modelIcecutter (183) and
        ''' axisIcecutter (202) are inside the ranges.
        ''' </summary>
        axisSiteMonolitBeams = 155
        counterSiteMonolitBeamsTop = 156
        counterSiteMonolitBeamsBottom = 157
        hatchSiteMonolitBeams = 158
        counterTopBeam = 159
        counterBottomBeam = 160
        counterIcecutterTop = 161
        counterIcecutterBottom = 162
        modelBeam = 163

        ''' <summary>
        ''' 164–179 are the support models, all inside one support range and all among the 3D parts
        ''' the ribbon status compares; peremychkaModel opens it.
        ''' </summary>
        peremychkaModel = 164
        modelNozzle = 165
        modelCabinetWall = 166
        modelRigel = 167
        modelSubFermenters = 168
        modelRack = 169
        modelGrillage = 170
        modelLeftHand = 171
        modelLeftHandCornice = 172
        modelRightHand = 173
        modelRightHandCornice = 174
        modelLeftPostcard = 175
        modelRightPostcard = 176
        modelPreparation = 177
        modelPile = 178
        pilotageModel = 179

        ''' <summary>
        ''' From here on the values no longer follow the element grouping. modelIcecutter (183) sits
        ''' between the two monolith-pillar contours, and counterPileBottom is numbered 201, far
        ''' from counterPileTop (154), so a role's value cannot be inferred from its neighbours.
        ''' </summary>
        modelSiteMonolitBeams = 180
        axisSiteMonolitPillar = 181
        counterSiteMonolitPillarTop = 182
        modelIcecutter = 183
        counterSiteMonolitPillarBottom = 184
        hatchSiteMonolitPillar = 185
        modelSiteMonolitPillar = 186
        axisTransitionSlabs = 187
        counterTransitionSlabsTop = 188
        counterTransitionSlabsBottom = 189
        modelTransitionSlabs = 190
        axisBridgeDeck = 191
        axisTransitionSlab = 192
        ''' <summary>
        ''' bridgeFenceRail (193) is a separate role from bridgeFenceRailModel (214); only the
        ''' latter falls in the fence range 213–218 that the ribbon status compares.
        ''' </summary>
        bridgeFenceRail = 193

        ''' <summary>
        ''' 194–199 are unused. 200–203 form the last support range, so counterPileBottom and
        ''' axisIcecutter count as support parts, while counterSiteMonolitPillarBottom (184) does
        ''' not.
        ''' </summary>
        modelCabinetWallPlate = 200
        counterPileBottom = 201
        axisIcecutter = 202
        modelUSubFermenters = 203

        ''' <summary>
        ''' Deck, transition slab, fence, cone and edge console roles start here. The ribbon status
        ''' reads only 205, 207, 209, 213–218 and 227, and the projection source reads 220–225, so
        ''' bridgeConeDesignStairComponentModel (228) is outside the cone-model range.
        ''' </summary>
        bridgeDeckPlan = 204
        bridgeDeckLayerModel = 205
        bridgeDeckModel = 206
        bridgeDeckSlabModel = 207
        transitionSlabPlan = 208
        transitionSlabModel = 209
        transitionSlabBeddingModel = 210
        transitionSlabSleeperModel = 211
        bridgeFencePlan = 212
        bridgeFenceBodyModel = 213
        bridgeFenceRailModel = 214
        bridgeFencePostModel = 215
        bridgeFenceConsoleModel = 216
        bridgeFenceFittingModel = 217
        bridgeFenceReflectorModel = 218
        bridgeConeDesignPlan = 219
        bridgeConeDesignEarthworkModel = 220
        bridgeConeDesignProtectionModel = 221
        bridgeConeDesignToeModel = 222
        bridgeConeDesignRiprapModel = 223
        bridgeConeDesignStairBodyModel = 224
        bridgeConeDesignStairRailingModel = 225
        bridgeEdgeConsolePlan = 226
        bridgeEdgeConsoleModel = 227
        bridgeConeDesignStairComponentModel = 228
        bridgeDeckCoverModel = 229
        bridgeDeckSlabPlan = 230
    End Enum

    ''' <summary>
    ''' Element class of a record. The ribbon counts end supports by class 1 and intermediate
    ''' supports by class 2 on the support axis record.
    ''' </summary>
    Public Enum classStructure
        ''' <summary>
        ''' SiteMonolitBeams.CreateRecord puts BeamI here for the monolith-joint records it makes;
        ''' the ribbon's support counts look only at 1 and 2, and only on support axis records.
        ''' </summary>
        OtherObject = 0
        LastPillar = 1
        MiddlePillar = 2
        Bridges = 3
        BeamI = 4
        NozzlePillar = 5
        CabinetWallPillar = 6
        RigelPillar = 7
        SubFermenters = 8
        RackPillar = 9
        GrillagePillar = 10
        PreparationPillar = 11
        PilePillar = 12
        HandLeftPillar = 13
        HandRightPillar = 14
        PostcardLeftPillar = 15
        PostcardRightPillar = 16
        ConeFirstPillars = 17
        ConeLastPillars = 18
        bridgeConeLeft = 19
        bridgeConeRight = 20
        BridgeEdgeConsole = 21
        BridgeFence = 22
        TransitionSlab = 23
    End Enum

    ''' <summary>Top-level group of a record (field ClassBridgeObject, optional).</summary>
    Public Enum classBridge
        ''' <summary>
        ''' ClassBridgeObject is the one stored field that the nine-argument constructor leaves out,
        ''' so it stays None there. SiteMonolitBeams.CreateRecord sets it to BridgeDesk through an
        ''' initializer instead.
        ''' </summary>
        None = 0
        Pillars = 1
        BridgeDesk = 2
        ConePillars = 3
    End Enum

    ''' <summary>Names of the tables in the extension dictionary (ToString is the key).</summary>
    Public Enum tableXRecords
        ''' <summary>
        ''' The key is the member name returned by ToString, such as PROJECT_STRUCTURES. Renaming a
        ''' member changes the table that is looked up, while the numbers 0 and 1 play no part in
        ''' the key.
        ''' </summary>
        PROJECT_STRUCTURES = 0
        PROJECT_BRIDGE = 1
    End Enum

    ''' <summary>
    ''' Every stored string starts as String.Empty, so a record from the parameterless constructor
    ''' has no Nothing strings until a caller assigns one.
    ''' </summary>
    Public Property Label As String = String.Empty
    Public Property Name As typeObject = typeObject.Null
    Public Property ClassObject As classStructure = classStructure.OtherObject
    Public Property ClassBridgeObject As classBridge = classBridge.None
    Public Property Description As String = String.Empty
    ''' <summary>
    ''' An empty KeyParameter means no parameters, and every get…() then returns Nothing.
    ''' SiteMonolitBeams.CreateRecord leaves it empty, so a new joint axis record reads as Nothing
    ''' until its JSON is written here.
    ''' </summary>
    Public Property KeyParameter As String = String.Empty
    Public Property IdStructure As String = String.Empty
    ''' <summary>
    ''' SiteMonolitBeams.CreateRecord gives each new record a fresh Guid string here. Two records
    ''' made for the same bridge therefore share IdStructure but differ in IdElement.
    ''' </summary>
    Public Property IdElement As String = String.Empty
    Public Property IdObject As String = String.Empty
    Public Property Note As String = String.Empty

    ''' <summary>The entity the record belongs to; run time only, never stored.</summary>
    <JsonIgnore()>
    <NonSerialized()>
    Private _dwgEntity As DwgEntity

    ''' <summary>
    ''' The property needs its own JsonIgnore because Newtonsoft.Json writes public properties by
    ''' default. NonSerialized on the field covers binary serialization of this Serializable class,
    ''' which works on fields and would otherwise try to include the drawing entity.
    ''' </summary>
    <JsonIgnore()>
    Public Property DWGEntity As DwgEntity
        Get
            Return _dwgEntity
        End Get
        Set(value As DwgEntity)
            _dwgEntity = value
        End Set
    End Property

    ''' <summary>
    ''' The object initializer in SiteMonolitBeams.CreateRecord relies on this parameterless
    ''' constructor, since the other constructor requires every stored value.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets each stored string plus ClassObject and Name, leaving ClassBridgeObject at None and
    ''' DWGEntity at Nothing. Arguments are stored as given, so a Nothing argument replaces the
    ''' String.Empty default.
    ''' </summary>
    Public Sub New(label As String, classObject As classStructure, name As typeObject, description As String,
                   keyParameter As String, idStructure As String, idElement As String, idObject As String, note As String)
        Me.Label = label
        Me.ClassObject = classObject
        Me.Name = name
        Me.Description = description
        Me.KeyParameter = keyParameter
        Me.IdStructure = idStructure
        Me.IdElement = idElement
        Me.IdObject = idObject
        Me.Note = note
    End Sub

#Region "KeyParameter readers"

    ''' <summary>
    ''' Reads KeyParameter as T. A blank or unreadable parameter gives Nothing.
    ''' </summary>
    Private Function ReadParameters(Of T As Class)() As T
        ' Nothing, an empty string and whitespace-only text are all caught here, before the parser
        ' is called.
        If String.IsNullOrWhiteSpace(KeyParameter) Then Return Nothing
        Try
            ' Newtonsoft.Json ignores JSON members the type lacks and leaves missing ones at their
            ' defaults. That is how older records read: SiteMonolitBeams.FullMonolitRecorded stays
            ' False when the stored text has no such member. The literal text null also gives
            ' Nothing.
            Return JsonConvert.DeserializeObject(Of T)(KeyParameter)
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each reader parses KeyParameter afresh and returns a new object, so edits to that object do
    ''' not change KeyParameter until it is serialized back. Name is not checked: text written for
    ''' another role still reads, with same-named members filled and the rest at their defaults.
    ''' </summary>
    Public Function getBridge() As Bridges
        Return ReadParameters(Of Bridges)()
    End Function

    Public Function getBeamI() As BeamI
        Return ReadParameters(Of BeamI)()
    End Function

    Public Function getModelBeam() As ModelBeam
        Return ReadParameters(Of ModelBeam)()
    End Function

    ''' <summary>Contours of a beam carry its span and row, as the model does.</summary>
    Public Function getCounterBeam() As ModelBeam
        Return ReadParameters(Of ModelBeam)()
    End Function

    Public Function getAxisBeamsPillar() As AxisBeamsPillar
        Return ReadParameters(Of AxisBeamsPillar)()
    End Function

    Public Function getAxisPlacementBeams() As TrajectoryPlacementBeams
        Return ReadParameters(Of TrajectoryPlacementBeams)()
    End Function

    Public Function getPillar() As Pillar
        Return ReadParameters(Of Pillar)()
    End Function

    Public Function getNozzlePillar() As NozzlePillar
        Return ReadParameters(Of NozzlePillar)()
    End Function

    Public Function getRigelPillar() As RigelPillar
        Return ReadParameters(Of RigelPillar)()
    End Function

    Public Function getCabinetWallPillar() As CabinetWallPillar
        Return ReadParameters(Of CabinetWallPillar)()
    End Function

    Public Function getHandPillar() As HandPillar
        Return ReadParameters(Of HandPillar)()
    End Function

    Public Function getPostcardPillar() As PostcardPillar
        Return ReadParameters(Of PostcardPillar)()
    End Function

    Public Function getGrillagePillar() As GrillagePillar
        Return ReadParameters(Of GrillagePillar)()
    End Function

    ''' <summary>
    ''' Grillage contours parse into GrillageContour, not the GrillagePillar that getGrillagePillar
    ''' reads from the grillage axis, so the reader must match the record's role.
    ''' </summary>
    Public Function getGrillageCounterPillar() As GrillageContour
        Return ReadParameters(Of GrillageContour)()
    End Function

    Public Function getPreparationPillar() As PreparationPillar
        Return ReadParameters(Of PreparationPillar)()
    End Function

    ''' <summary>
    ''' SubFermenters.getSubFermentersPillar calls this on each pad record. A Nothing result stays
    ''' in its array and sorts after every readable pad, because it is ordered as Integer.MaxValue.
    ''' </summary>
    Public Function getSubFermenters() As SubFermenters
        Return ReadParameters(Of SubFermenters)()
    End Function

    Public Function getRackPillar() As RackPillar
        Return ReadParameters(Of RackPillar)()
    End Function

    Public Function getPilePillar() As PilePillar
        Return ReadParameters(Of PilePillar)()
    End Function

#End Region

    ''' <summary>
    ''' Of the candidates found for one element, returns the only one whose parameters are
    ''' readable JSON. None, several, or an unreadable one give Nothing.
    ''' </summary>
    Public Shared Function isValidateDataStructure(elements As List(Of StructureElement)) As StructureElement
        ' A Nothing list gives Nothing without throwing.
        If elements Is Nothing Then Return Nothing
        ' Nothing entries are dropped before counting. So {Nothing, A} yields A, while {A, B}, {}
        ' and {Nothing} all yield Nothing.
        Dim found As List(Of StructureElement) = elements.Where(Function(item) item IsNot Nothing).ToList()
        If found.Count <> 1 Then Return Nothing
        ' The single remaining candidate is still rejected when FuncJson.IsValidJson does not
        ' accept its KeyParameter, so a caller never gets a record whose parameters fail that
        ' check.
        If Not FuncJson.IsValidJson(found(0).KeyParameter) Then Return Nothing
        Return found(0)
    End Function

    ''' <summary>Caption of a role, as shown to the user and written to legacy records.</summary>
    Public Shared Function GetDescription(value As typeObject) As String
        ' Every typeObject member has its own case below, so Case Else is reached only for a
        ' number outside the enum. SiteMonolitBeams.CreateRecord stores this caption as
        ' Description, so editing a caption changes the Description of records made afterwards.
        Select Case value
            Case typeObject.Null : Return "Не задано"
            Case typeObject.OtherElement : Return "Прочий элемент"
            Case typeObject.axisBridge : Return "Главная ось сооружения"
            Case typeObject.boundaresBridge : Return "Границы сооружения"
            Case typeObject.axisTrajectoryPlacementBeams : Return "Траектория раскладки балок"
            Case typeObject.axisBeam : Return "Ось балки"
            Case typeObject.axisPillar : Return "Ось опоры"
            Case typeObject.axisNozzle : Return "Ось насадки"
            Case typeObject.contourNozzleTop : Return "Контур насадки по верху"
            Case typeObject.contourNozzleBottom : Return "Контур насадки по низу"
            Case typeObject.contourNozzleCabinetWall : Return "Контур насадки под шкафной стенкой"
            Case typeObject.contourNozzleLeftConsole : Return "Контур левой консоли насадки"
            Case typeObject.contourNozzleRightConsole : Return "Контур правой консоли насадки"
            Case typeObject.axisCabinetWall : Return "Ось шкафной стенки"
            Case typeObject.contourCabinetWallTop : Return "Контур шкафной стенки по верху"
            Case typeObject.contourCabinetWallBottom : Return "Контур шкафной стенки по низу"
            Case typeObject.contourCabinetWallPlateTop : Return "Контур плиты шкафной стенки по верху"
            Case typeObject.contourCabinetWallPlateBottom : Return "Контур плиты шкафной стенки по низу"
            Case typeObject.lineCabinetWallPlate : Return "Линия плиты шкафной стенки"
            Case typeObject.axisRigel : Return "Ось ригеля"
            Case typeObject.axisPillarBeams : Return "Ось опирания балок"
            Case typeObject.beamPlanContour : Return "Контур балки в плане"
            Case typeObject.counterRigelTop : Return "Контур ригеля по верху"
            Case typeObject.counterRigelBottom : Return "Контур ригеля по низу"
            Case typeObject.contourRigelCenter : Return "Контур ригеля по центру"
            Case typeObject.axisLeftHand : Return "Ось левого откосного крыла"
            Case typeObject.counterLeftHandTop : Return "Контур левого откосного крыла по верху"
            Case typeObject.counterLeftHandBottom : Return "Контур левого откосного крыла по низу"
            Case typeObject.counterLeftHandCorniceTop : Return "Контур карниза левого крыла по верху"
            Case typeObject.counterLeftHandCorniceBottom : Return "Контур карниза левого крыла по низу"
            Case typeObject.axisRightHand : Return "Ось правого откосного крыла"
            Case typeObject.counterRightHandTop : Return "Контур правого откосного крыла по верху"
            Case typeObject.counterRightHandBottom : Return "Контур правого откосного крыла по низу"
            Case typeObject.counterRightHandCorniceTop : Return "Контур карниза правого крыла по верху"
            Case typeObject.counterRightHandCorniceBottom : Return "Контур карниза правого крыла по низу"
            Case typeObject.axisLeftPostcard : Return "Ось левого открылка"
            Case typeObject.counterLeftPostcardTop : Return "Контур левого открылка по верху"
            Case typeObject.counterLeftPostcardBottom : Return "Контур левого открылка по низу"
            Case typeObject.axisRightPostcard : Return "Ось правого открылка"
            Case typeObject.counterRightPostcardTop : Return "Контур правого открылка по верху"
            Case typeObject.counterRightPostcardBottom : Return "Контур правого открылка по низу"
            Case typeObject.axisSubFermenters : Return "Ось подферменника"
            Case typeObject.counterSubFermentersTop : Return "Контур подферменника по верху"
            Case typeObject.counterSubFermentersBottom : Return "Контур подферменника по низу"
            Case typeObject.counterSubFermentersUTop : Return "Контур уширения подферменника по верху"
            Case typeObject.counterSubFermentersUBottom : Return "Контур уширения подферменника по низу"
            Case typeObject.axisRack : Return "Ось стойки"
            Case typeObject.counterRackTop : Return "Контур стойки по верху"
            Case typeObject.counterRackBottom : Return "Контур стойки по низу"
            Case typeObject.axisGrillage : Return "Ось ростверка"
            Case typeObject.counterGrillageTop : Return "Контур ростверка по верху"
            Case typeObject.counterGrillageBottom : Return "Контур ростверка по низу"
            Case typeObject.axisPreparation : Return "Ось подготовки"
            Case typeObject.counterPreparationTop : Return "Контур подготовки по верху"
            Case typeObject.counterPreparationBottom : Return "Контур подготовки по низу"
            Case typeObject.axisPile : Return "Ось сваи"
            Case typeObject.counterPileTop : Return "Контур сваи по верху"
            ' counterPileBottom is listed beside counterPileTop although its value is 201. Select
            ' Case matches by value, so the order of cases does not change any result.
            Case typeObject.counterPileBottom : Return "Контур сваи по низу"
            Case typeObject.axisSiteMonolitBeams : Return "Ось участка омоноличивания балок"
            Case typeObject.counterSiteMonolitBeamsTop : Return "Контур омоноличивания балок по верху"
            Case typeObject.counterSiteMonolitBeamsBottom : Return "Контур омоноличивания балок по низу"
            Case typeObject.hatchSiteMonolitBeams : Return "Штриховка омоноличивания балок"
            Case typeObject.counterTopBeam : Return "Контур балки по верху"
            Case typeObject.counterBottomBeam : Return "Контур балки по низу"
            Case typeObject.counterIcecutterTop : Return "Контур ледореза по верху"
            Case typeObject.counterIcecutterBottom : Return "Контур ледореза по низу"
            Case typeObject.modelBeam : Return "Модель балки"
            Case typeObject.peremychkaModel : Return "Модель перемычки"
            Case typeObject.modelNozzle : Return "Модель насадки"
            Case typeObject.modelCabinetWall : Return "Модель шкафной стенки"
            Case typeObject.modelRigel : Return "Модель ригеля"
            Case typeObject.modelSubFermenters : Return "Модель подферменника"
            Case typeObject.modelRack : Return "Модель стойки"
            Case typeObject.modelGrillage : Return "Модель ростверка"
            Case typeObject.modelLeftHand : Return "Модель левого откосного крыла"
            Case typeObject.modelLeftHandCornice : Return "Модель карниза левого крыла"
            Case typeObject.modelRightHand : Return "Модель правого откосного крыла"
            Case typeObject.modelRightHandCornice : Return "Модель карниза правого крыла"
            Case typeObject.modelLeftPostcard : Return "Модель левого открылка"
            Case typeObject.modelRightPostcard : Return "Модель правого открылка"
            Case typeObject.modelPreparation : Return "Модель подготовки"
            Case typeObject.modelPile : Return "Модель сваи"
            Case typeObject.pilotageModel : Return "Модель пилона"
            Case typeObject.modelSiteMonolitBeams : Return "Модель омоноличивания балок"
            Case typeObject.axisSiteMonolitPillar : Return "Ось омоноличивания опоры"
            Case typeObject.counterSiteMonolitPillarTop : Return "Контур омоноличивания опоры по верху"
            ' modelIcecutter follows the enum's value order (183), not the grouping of the
            ' icecutter axis and contours.
            Case typeObject.modelIcecutter : Return "Модель ледореза"
            Case typeObject.counterSiteMonolitPillarBottom : Return "Контур омоноличивания опоры по низу"
            Case typeObject.hatchSiteMonolitPillar : Return "Штриховка омоноличивания опоры"
            Case typeObject.modelSiteMonolitPillar : Return "Модель омоноличивания опоры"
            Case typeObject.axisTransitionSlabs : Return "Ось переходных плит"
            Case typeObject.counterTransitionSlabsTop : Return "Контур переходных плит по верху"
            Case typeObject.counterTransitionSlabsBottom : Return "Контур переходных плит по низу"
            Case typeObject.modelTransitionSlabs : Return "Модель переходных плит"
            Case typeObject.axisBridgeDeck : Return "Ось мостового полотна"
            Case typeObject.axisTransitionSlab : Return "Ось переходной плиты"
            ' This caption belongs to the plain fence rail role (193); the fence rail model (214)
            ' has its own caption further down.
            Case typeObject.bridgeFenceRail : Return "Перила ограждения"
            Case typeObject.modelCabinetWallPlate : Return "Модель плиты шкафной стенки"
            Case typeObject.axisIcecutter : Return "Ось ледореза"
            Case typeObject.modelUSubFermenters : Return "Модель уширения подферменника"
            Case typeObject.bridgeDeckPlan : Return "Мостовое полотно в плане"
            Case typeObject.bridgeDeckLayerModel : Return "Модель слоя дорожной одежды"
            Case typeObject.bridgeDeckModel : Return "Модель мостового полотна"
            Case typeObject.bridgeDeckSlabModel : Return "Модель монолитной плиты"
            Case typeObject.transitionSlabPlan : Return "Переходная плита в плане"
            Case typeObject.transitionSlabModel : Return "Модель переходной плиты"
            Case typeObject.transitionSlabBeddingModel : Return "Модель подушки переходной плиты"
            Case typeObject.transitionSlabSleeperModel : Return "Модель лежня переходной плиты"
            Case typeObject.bridgeFencePlan : Return "Ограждение в плане"
            Case typeObject.bridgeFenceBodyModel : Return "Модель тела ограждения"
            Case typeObject.bridgeFenceRailModel : Return "Модель балки ограждения"
            Case typeObject.bridgeFencePostModel : Return "Модель стойки ограждения"
            Case typeObject.bridgeFenceConsoleModel : Return "Модель консоли ограждения"
            Case typeObject.bridgeFenceFittingModel : Return "Модель закладной детали ограждения"
            Case typeObject.bridgeFenceReflectorModel : Return "Модель световозвращателя ограждения"
            Case typeObject.bridgeConeDesignPlan : Return "Конус в плане"
            Case typeObject.bridgeConeDesignEarthworkModel : Return "Модель тела конуса"
            Case typeObject.bridgeConeDesignProtectionModel : Return "Модель укрепления конуса"
            Case typeObject.bridgeConeDesignToeModel : Return "Модель упора конуса"
            Case typeObject.bridgeConeDesignRiprapModel : Return "Модель каменной наброски конуса"
            Case typeObject.bridgeConeDesignStairBodyModel : Return "Модель лестничного схода"
            Case typeObject.bridgeConeDesignStairRailingModel : Return "Модель перил лестничного схода"
            Case typeObject.bridgeEdgeConsolePlan : Return "Крайняя консоль в плане"
            Case typeObject.bridgeEdgeConsoleModel : Return "Модель крайней консоли"
            Case typeObject.bridgeConeDesignStairComponentModel : Return "Модель элемента лестничного схода"
            Case typeObject.bridgeDeckCoverModel : Return "Модель покрытия мостового полотна"
            Case typeObject.bridgeDeckSlabPlan : Return "Монолитная плита в плане"
            ' For a value with no member, ToString gives the bare number: CType(199, typeObject)
            ' yields "199". A caption that is only digits therefore marks a role value missing
            ' from the enum.
            Case Else : Return value.ToString()
        End Select
    End Function

End Class
