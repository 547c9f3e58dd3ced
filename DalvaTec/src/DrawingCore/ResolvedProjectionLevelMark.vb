Namespace DrawingCore
  ''' <summary>
  ''' Разрешенная аксонометрическая отметка уровня с зафиксированной геометрией и семантикой отображения.
  ''' </summary>
  Public NotInheritable Class ResolvedProjectionLevelMark

    ''' <summary>
    ''' Создает разрешенную аксонометрическую отметку уровня.
    ''' </summary>
    ''' <param name="intent">Проверяемое намерение отметки уровня.</param>
    ''' <param name="localAnchor">Точка привязки отметки в локальной системе модели.</param>
    ''' <param name="projectedAnchor">Проекция точки привязки в координатах аннотационного слоя.</param>
    ''' <param name="worldElevationMetres">Мировая высота, которую проверенно представляет отметка уровня.</param>
    Public Sub New(ByVal intent As ProjectionLevelMarkIntent, ByVal localAnchor As ModelPoint3, ByVal projectedAnchor As ViewPoint2, ByVal worldElevationMetres As Double)
      If intent Is Nothing Then Throw New ArgumentNullException(NameOf(intent))
      If localAnchor Is Nothing Then Throw New ArgumentNullException(NameOf(localAnchor))
      If projectedAnchor Is Nothing Then Throw New ArgumentNullException(NameOf(projectedAnchor))

      ' The world value is checked first, so a bad input is reported before it is used in the
      ' subtraction.
      ContractValidation.Finite(worldElevationMetres, NameOf(worldElevationMetres))
      Dim displayedElevation As Double = worldElevationMetres
      If intent.DatumMode = ProjectionLevelDatumMode.Relative Then
        ' For a relative datum, displayed = world − datum. For example, world 12.5 with datum 10.0
        ' displays 2.5.
        displayedElevation -= intent.DatumElevationMetres
      End If
      ' Two finite values can still give an infinite difference, for example 1e308 − (−1e308). The
      ' error is reported against worldElevationMetres.
      ContractValidation.Finite(displayedElevation, NameOf(worldElevationMetres))

      Me.Intent = intent
      Me.LocalAnchor = localAnchor
      Me.ProjectedAnchor = projectedAnchor
      ' −0.0 compares equal to 0, so this stores +0.0 in place of a negative zero. A mark exactly
      ' at its datum then does not carry a minus sign.
      Me.WorldElevationMetres = If(worldElevationMetres = 0R, 0R, worldElevationMetres)
      Me.DisplayElevationMetres = If(displayedElevation = 0R, 0R, displayedElevation)
    End Sub

    ''' <summary>
    ''' Возвращает намерение отметки уровня.
    ''' </summary>
    Public ReadOnly Property Intent As ProjectionLevelMarkIntent

    ''' <summary>
    ''' Возвращает точку привязки отметки в локальной системе модели.
    ''' </summary>
    Public ReadOnly Property LocalAnchor As ModelPoint3

    ''' <summary>
    ''' Возвращает проекцию точки привязки в координатах аннотационного слоя.
    ''' </summary>
    Public ReadOnly Property ProjectedAnchor As ViewPoint2

    ''' <summary>
    ''' Возвращает мировую высоту в метрах, которую проверенно представляет отметка уровня.
    ''' </summary>
    Public ReadOnly Property WorldElevationMetres As Double

    ''' <summary>
    ''' Возвращает значение отметки, которое должно быть напечатано.
    ''' </summary>
    Public ReadOnly Property DisplayElevationMetres As Double

  End Class
End Namespace
