' Stand-in for PropertyGridEx (third-party WinForms PropertyGrid subclass, not served by the
' package feed). TORTERIOPropertyGrid uses only members the WinForms PropertyGrid has.
Namespace PropertyGridEx
    Public Class PropertyGridEx
        Inherits System.Windows.Forms.PropertyGrid
    End Class
End Namespace
