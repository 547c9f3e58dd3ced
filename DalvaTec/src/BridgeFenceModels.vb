' Holds fence settings stored as JSON: cross-section profile points and skip intervals given as
' start and end offsets. Every serialized property is Required.Always, so a missing value makes
' deserialization fail.
Imports System.ComponentModel
Imports Newtonsoft.Json

Public Class BridgeFenceProfilePoint

    <JsonProperty(Required:=Required.Always)>
    Public Property Y As Double

    <JsonProperty(Required:=Required.Always)>
    Public Property Z As Double

    Public Sub New()
    End Sub

    Public Sub New(y As Double, z As Double)
        Me.Y = y
        Me.Z = z
    End Sub

End Class

Public Class BridgeFenceSkipInterval

    <JsonProperty(Required:=Required.Always)>
    <Browsable(False)>
    Public Property Id As String

    <JsonProperty(Required:=Required.Always)>
    <Browsable(False)>
    Public Property Name As String

    <JsonProperty(Required:=Required.Always)>
    Public Property StartOffset As Double

    <JsonProperty(Required:=Required.Always)>
    Public Property EndOffset As Double

    Public Sub New()
        ' The "N" format gives 32 hex digits without hyphens; loaded JSON replaces both defaults.
        Id = Guid.NewGuid().ToString("N")
        Name = "Разрыв"
    End Sub

End Class
