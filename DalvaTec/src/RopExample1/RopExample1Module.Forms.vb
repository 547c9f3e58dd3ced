Namespace RopExample1
    ''' <summary>
    ''' The commands whose forms are their own files (beam layout, piers, abutments, licence). They
    ''' stand apart so the rest of the module builds while those forms are missing.
    ''' </summary>
    Partial Public Class RopExample1Module

        ''' <summary>Beam layout.</summary>
        Public Sub PlacementFixedBeams()
            ShowCommandForm(Function() New FormPlacementBeams())
        End Sub

        ''' <summary>Intermediate piers.</summary>
        Public Sub CreateMiddlePillarsBridge()
            ShowCommandForm(Function() New FormCreateMiddlePillars())
        End Sub

        ''' <summary>Abutments.</summary>
        Public Sub CreateLastPillarsBridge()
            ShowCommandForm(Function() New FormCreateLastPillars())
        End Sub

        ''' <summary>Licence activation.</summary>
        Public Sub ActivateModule()
            ShowCommandForm(Function() New FormRegistration())
        End Sub

        ''' <summary>The form works on the bridges model shown on the plan; it is shown modal.</summary>
        Private Shared Sub ShowCommandForm(create As Func(Of Form))
            Try
                If create Is Nothing Then Return
                ResolveEntry(quiet:=True)
                Using form = create()
                    form.ShowDialog(Owner)
                End Using
                RefreshViews()
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

    End Class
End Namespace
