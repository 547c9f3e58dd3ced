' Puts an icon embedded in the executing assembly on a form's title bar, loading it once and
' sharing the cached Icon; Apply leaves the form unchanged if the form or resource is missing.
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Friend NotInheritable Class MirobexWindowIcon
  Private Const ResourceName As String = "DalvaTec.Resources.mirobex_window.ico"

  Private Shared iconValue As Icon
  ''' <summary>
  ''' Set even when the resource is absent, so a missing icon is looked up only once.
  ''' </summary>
  Private Shared iconLoaded As Boolean

  Private Sub New()
  End Sub

  Friend Shared Sub Apply(form As Form)
    If form Is Nothing Then
      Return
    End If

    Dim windowIcon = GetIcon()
    If windowIcon Is Nothing Then
      Return
    End If

    form.ShowIcon = True
    form.Icon = windowIcon
  End Sub

  Private Shared Function GetIcon() As Icon
    If iconLoaded Then
      Return iconValue
    End If

    SyncLock GetType(MirobexWindowIcon)
      ' Checked again under the lock because another thread may have finished loading while this
      ' one waited.
      If iconLoaded Then
        Return iconValue
      End If

      Using stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(ResourceName)
        If stream IsNot Nothing Then
          iconValue = DirectCast(New Icon(stream).Clone(), Icon)
        End If
      End Using

      iconLoaded = True
    End SyncLock

    Return iconValue
  End Function

End Class
