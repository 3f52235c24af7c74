Option Explicit On
Option Strict Off

Partial Public Class clsShortcutsAndFolders
  ''' <summary>
  ''' UTC time at which the shortcuts held here were last loaded in full from the server. It starts
  ''' at the time the store is created.
  ''' </summary>
  Public Property LastShortcutRefreshTime As DateTime = DateTime.UtcNow
End Class
