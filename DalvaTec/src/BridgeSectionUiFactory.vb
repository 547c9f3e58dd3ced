Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Each factory method is Shared and builds a new form, dialog or control on every call, so callers
''' own and dispose what they get back.
''' </summary>
Friend NotInheritable Class BridgeSectionUiFactory
    ''' <summary>
    ''' Holds shared members only; the private constructor blocks instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The form clamps defaultHalfWidth to 0.1..1000000 before showing it. For example, 0 opens as
    ''' 0.1, so callers need not range-check the value.
    ''' </summary>
    Friend Shared Function CreatePlacementForm(presets As IEnumerable(Of BridgeSectionPreset), defaultHalfWidth As Double) As BridgeSectionPlacementForm
        Return New BridgeSectionPlacementForm(presets, defaultHalfWidth)
    End Function

    Friend Shared Function CreateFrameChrome() As BridgeSectionFrameChrome
        Return New BridgeSectionFrameChrome()
    End Function

    ''' <summary>
    ''' Neither argument may be Nothing. Each numeric field of style must fit its input's range,
    ''' such as ScaleDenominator within 0..1000000 or Precision within 0..8, or construction throws.
    ''' </summary>
    Friend Shared Function CreateStyleDialog(style As BridgeSectionAnnotationStyle, layerNames As IEnumerable(Of String)) As BridgeSectionStyleDialog
        Return New BridgeSectionStyleDialog(style, layerNames)
    End Function

    ''' <summary>
    ''' The colours and flat borders match the placement form's create button. The right margin of 7
    ''' spaces out buttons placed next to each other in a row.
    ''' </summary>
    Friend Shared Function CreateToolbarButton(text As String) As Button
        Dim button As New Button() With {
            .Text = text,
            .AutoSize = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(239, 246, 255),
            .ForeColor = Color.FromArgb(30, 64, 175),
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular),
            .Margin = New Padding(0, 0, 7, 0)
        }
        button.FlatAppearance.BorderColor = Color.FromArgb(147, 197, 253)
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(219, 234, 254)
        button.FlatAppearance.MouseDownBackColor = Color.FromArgb(191, 219, 254)
        Return button
    End Function

    ''' <summary>
    ''' Appearance.Button draws the check box as a push toggle that starts pressed, in a green
    ''' palette unlike the blue toolbar buttons.
    ''' </summary>
    Friend Shared Function CreateSnapToggle(text As String) As CheckBox
        Dim toggle As New CheckBox() With {
            .Text = text,
            .Appearance = Appearance.Button,
            .AutoSize = True,
            .Checked = True,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(236, 253, 245),
            .ForeColor = Color.FromArgb(6, 95, 70),
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular),
            .Margin = New Padding(0, 0, 7, 0)
        }
        toggle.FlatAppearance.BorderColor = Color.FromArgb(110, 231, 183)
        Return toggle
    End Function

    ''' <summary>
    ''' Minimum is zero for every caller. Increment is 1 when decimalPlaces is 0 and 0.1 otherwise;
    ''' precision, built with 0 places and maximum 8, steps 0, 1, … 8.
    ''' </summary>
    Friend Shared Function CreateStyleNumber(value As Double, decimalPlaces As Integer, maximum As Double) As NumericUpDown
        ' The initializer assigns properties in order, so Maximum is set before Value.
        ' NumericUpDown throws if Value falls outside Minimum..Maximum, so value must lie between
        ' 0 and maximum.
        Return New NumericUpDown() With {
            .Dock = DockStyle.Fill,
            .DecimalPlaces = decimalPlaces,
            .Minimum = Decimal.Zero,
            .Maximum = CDec(maximum),
            .Increment = If(decimalPlaces = 0, Decimal.One, New Decimal(1, 0, 0, False, 1)),
            .Value = CDec(value)
        }
    End Function
End Class
