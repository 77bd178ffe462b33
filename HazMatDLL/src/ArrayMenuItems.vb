''' <summary>
''' Holds one menu entry: display name, applet name and a submenu flag.
''' </summary>
Public Class ArrayMenuItems

    Public Property AppDisplayName As String
    Public Property AppletName As String
    Public Property SubMenu As Boolean

End Class
