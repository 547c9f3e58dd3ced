' Holds one selectable bridge object's identifiers, display labels, current appearance values and
' capability flags for batch appearance editing. Both constructors end in the full one, which
' copies every argument into a property. Only Values can be reassigned afterwards; identity,
' labels and flags stay fixed for the item's lifetime.
Option Strict On

''' <summary>Один объект мостового дерева для пакетной настройки внешнего вида.</summary>
''' <remarks>
''' <b>IsModel3D</b> отмечает элементы с объемной моделью. <b>SupportsFill</b> отмечает
''' элементы, у которых можно настроить заливку.
''' </remarks>
Public NotInheritable Class BridgeAppearanceItem
  ''' <summary>
  ''' Forwards with supportsFill fixed to False, so items built through this overload never offer
  ''' fill settings; isModel3D defaults to False too.
  ''' </summary>
  Public Sub New(selectionId As String, bridgeId As String, bridgeLabel As String, classLabel As String, typeLabel As String, itemLabel As String, values As DalvaTec.BridgeAppearanceValues, supportsWidth As Boolean, supportsBody As Boolean, Optional isModel3D As Boolean = False)
    Me.New(selectionId, bridgeId, bridgeLabel, classLabel, typeLabel, itemLabel, values, supportsWidth, supportsBody, isModel3D, False)
  End Sub

  ''' <summary>
  ''' Assigns each argument as given, with no null or blank checks.
  ''' </summary>
  Public Sub New(selectionId As String, bridgeId As String, bridgeLabel As String, classLabel As String, typeLabel As String, itemLabel As String, values As DalvaTec.BridgeAppearanceValues, supportsWidth As Boolean, supportsBody As Boolean, isModel3D As Boolean, supportsFill As Boolean)
    Me.SelectionId = selectionId
    Me.BridgeId = bridgeId
    Me.BridgeLabel = bridgeLabel
    Me.ClassLabel = classLabel
    Me.TypeLabel = typeLabel
    Me.ItemLabel = itemLabel
    Me.Values = values
    Me.SupportsWidth = supportsWidth
    Me.SupportsBody = supportsBody
    Me.IsModel3D = isModel3D
    Me.SupportsFill = supportsFill
  End Sub

  Public ReadOnly Property SelectionId As String
  Public ReadOnly Property BridgeId As String
  Public ReadOnly Property BridgeLabel As String
  Public ReadOnly Property ClassLabel As String
  Public ReadOnly Property TypeLabel As String
  Public ReadOnly Property ItemLabel As String
  ''' <summary>
  ''' The only settable property, so new appearance values can be stored on an existing item without
  ''' rebuilding it.
  ''' </summary>
  Public Property Values As DalvaTec.BridgeAppearanceValues
  Public ReadOnly Property SupportsWidth As Boolean
  Public ReadOnly Property SupportsBody As Boolean
  Public ReadOnly Property IsModel3D As Boolean
  Public ReadOnly Property SupportsFill As Boolean
End Class
