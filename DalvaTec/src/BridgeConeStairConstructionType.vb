''' <summary>
''' Values are the indexes of the construction combo items (Монолитная, Сборная ЖБ, Стальная).
''' The other names are the same kinds under older names.
''' </summary>
Public Enum BridgeConeStairConstructionType
    Monolithic = 0
    PrecastConcrete = 1
    Steel = 2
    LegacyMonolithic = 0
    Monolith = 0
    MonolithicOnGround = 0
    CastInPlace = 0
    Reinforced = 0
    Stair = 0
    NoData = 0
    Mifi = 1
End Enum
