' Maps each arrangement model to the MirobexBridgesModel that owns it, so code holding only the
' arrangement can reach the owning root. Register and Unregister maintain the map, and GetRoot
' reads it. GetDrawing and GetModelObject prefer the registered root and fall back to the
' arrangement when none exists. GetArrangement goes the other way, accepting either type.
Imports System.Runtime.CompilerServices
Imports Topomatic.Arrangements
Imports Topomatic.Dwg

Public NotInheritable Class BridgeModelRuntime

    ''' <summary>
    ''' Keys are held weakly, so an entry vanishes once its arrangement is collected and the table
    ''' never keeps an arrangement alive.
    ''' </summary>
    Private Shared ReadOnly Roots As New ConditionalWeakTable(Of ArrangementModel, MirobexBridgesModel)()

    Private Sub New()
    End Sub

    Public Shared Function GetArrangement(model As Object) As ArrangementModel

        Dim arrangement = TryCast(model, ArrangementModel)
        If arrangement IsNot Nothing Then
            Return arrangement
        End If

        Dim bridgeModel = TryCast(model, MirobexBridgesModel)
        If bridgeModel IsNot Nothing Then
            Return bridgeModel.Arrangement
        End If

        Return Nothing
    End Function

    Public Shared Function GetDrawing(arrangement As ArrangementModel) As Drawing

        If arrangement Is Nothing Then
            Return Nothing
        End If

        ' A registered root's drawing takes precedence over the arrangement's own Drawing.
        Dim root = GetRoot(arrangement)
        If root IsNot Nothing Then
            Return root.Drawing
        End If

        Return arrangement.Drawing
    End Function

    Public Shared Function GetRoot(arrangement As ArrangementModel) As MirobexBridgesModel

        If arrangement Is Nothing Then
            Return Nothing
        End If

        Dim result As MirobexBridgesModel = Nothing
        ' When no entry exists, TryGetValue leaves result as Nothing, which is what callers
        ' receive.
        Roots.TryGetValue(arrangement, result)
        Return result
    End Function

    Public Shared Function GetModelObject(arrangement As ArrangementModel) As Object

        If arrangement Is Nothing Then
            Return Nothing
        End If

        Dim root = GetRoot(arrangement)
        If root IsNot Nothing Then
            Return root
        End If

        Return arrangement
    End Function

    Friend Shared Sub Register(root As MirobexBridgesModel, arrangement As ArrangementModel)

        ' A null root or arrangement is ignored without error.
        If root Is Nothing OrElse arrangement Is Nothing Then
            Return
        End If

        ' ConditionalWeakTable.Add throws on an existing key, so the old entry is removed first
        ' and re-registering replaces the previous root.
        Roots.Remove(arrangement)
        Roots.Add(arrangement, root)
    End Sub

    Friend Shared Sub Unregister(arrangement As ArrangementModel)
        If arrangement IsNot Nothing Then Roots.Remove(arrangement)
    End Sub

End Class
