' Two private enumerations nested in the properties control: one names the kind of existing
' annotation to repick, the other is a combinable set of editor inputs.
Imports System.Windows.Forms
Imports DalvaTec.DrawingCore

Partial Friend NotInheritable Class ProjectionAnnotationPropertiesControl
    Inherits UserControl
    Implements IProjectionAnnotationCanvasHost

    Private Enum ExistingRepickKind
        Dimension = 0
        Leader = 1
        LevelMark = 2
    End Enum

    ''' <summary>
    ''' Each value is a distinct power of two, so inputs combine with Or and test with And; for
    ''' example, Axis Or Text gives 260.
    ''' </summary>
    <Flags>
    Private Enum EditorInputKey
        None = 0
        Kind = 1
        View = 2
        Axis = 4
        FirstReference = 8
        FirstExtremum = 16
        SecondReference = 32
        SecondExtremum = 64
        TextMode = 128
        Text = 256
        OffsetX = 512
        OffsetY = 1024
        DatumMode = 2048
        DatumValue = 4096
    End Enum

End Class
